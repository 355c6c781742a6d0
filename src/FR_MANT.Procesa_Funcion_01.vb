' Runs one family of named commands for the maintenance form and returns each command's result as
' a string. The caller passes the command name in Funcion and its argument text in Parametros, and
' one Select Case branch handles it; a name not listed here sets Funcion_Procesada to False so the
' caller can try another handler. Most branches split the arguments with Get_Campos into fields
' read from index 1, may first expand field references with Traduce_Campos, and feed
' sub-expressions back through Procesa_Funcion, so commands nest inside one another. Conditional
' commands split their then and else action lists with Get_Partes and run each part in order.
' Every branch reads or changes form state shared with the rest of the class, such as text boxes,
' grids, buttons, shared value stores and flags like Buscando, Es_Alta, Es_Modi and Cancela_Bot.
Imports System.Math

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' LParametros_Llamada is used only to build warning messages. Parametros is the argument text
    ''' after the command name, and Funcion is the command name with its trailing "=". Branches that
    ''' end with Exit Function return their own value. The other branches fall through to the end
    ''' and return Funcion_01.
    ''' </summary>
    Private Function Procesa_Funcion_01(ByVal LParametros_Llamada As String, ByVal Parametros As String, ByVal Funcion As String, ByRef Funcion_Procesada As Boolean) As String
        ' Assume the command is handled. Only Case Else clears this flag, so every listed name
        ' counts as processed even when its branch does nothing.
        Funcion_Procesada = True
        ' Holds the result of the last nested Procesa_Funcion call made by the conditional
        ' branches. It is returned at the end, and it stays "" for branches that never set it.
        Dim Funcion_01 As String = ""
        Dim Art_Resultante As String = ""
        Dim NomTxt As String
        Dim Parametros_P As String, ParametrosDestAnt As String
        ' Both arrays are reused across branches. SCampos is split again several times inside one
        ' branch, for example once per condition and again for the action lists.
        Dim SCampos() As String = Nothing, SCamposI() As String = Nothing
        Dim Numero As Double, NumeroB As Double, Numerof As Double
        Dim WCod As String, WDesc As String, WTam As String, CodP As String, CodProv As String
        Dim ValorA As String, DatoText As String
        Dim Sql As String
        Dim i As Short, Y As Short, Z As Short, II As Short, Pest As Short
        Dim Txt As MiTextbox
        Dim Bot As MiButton
        Dim Lab As MiLabel
        Dim MaxS As Integer
        Dim Truncado As Boolean
        Dim Verifico_Funciones As Boolean


        ' Matching is exact and case-sensitive on the full name including "=". A name that differs
        ' only in spacing or case reaches Case Else.
        Select Case Funcion
            'Funciones
            Case "ASIGNACION="

                ' ASIGNACION= takes "target|expression" and writes the evaluated expression to a
                ' text box, a shared store selected by a "!X-" prefix, a grid cell, a command
                ' parameter or the last entered text box. It always returns "".
                Parametros_P = Parametros

                ' Field references are expanded only when the text holds "!" or "@" and contains
                ' neither "!P-SERVIDOR" nor "Comm_UCFGACC". Those two markers must reach the
                ' branches below unexpanded.
                If (InStr(Parametros_P, "!P-SERVIDOR", CompareMethod.Binary) = 0 And InStr(Parametros_P, "Comm_UCFGACC", CompareMethod.Binary) = 0) AndAlso (InStr(Parametros_P, "!", CompareMethod.Binary) > 0 Or InStr(Parametros_P, "@", CompareMethod.Binary) > 0) Then
                    If Pantalla = "U-CFG-ACC" And Comm_UCFGACC <> "" Then
                        'No sacamos campos
                    Else
                        ' On screen U-CFG-ACC with a pending Comm_UCFGACC the arguments stay raw.
                        ' Otherwise the target and the expression are expanded together before the
                        ' split.
                        Parametros_P = Traduce_Campos(Parametros_P, False)
                    End If
                End If

                'Cargamos los campos

                SCampos = Comun_Publico.Get_Campos(Parametros_P)


                ' A "#" in the expression triggers symbol translation. The one exception is when
                ' the Empresa check passes for one configured company and the call contains
                ' "T-01", in which case the expression is left as written.
                If InStr(SCampos(2), "#") > 0 Then
                    If Comun_Publico.Empresa("DORVARIX") And InStr(Parametros, "T-01", CompareMethod.Binary) > 0 Then
                        ' No se traduce simbolos
                    Else
                        SCampos(2) = Traduce_Simbolos(SCampos(2), True)
                    End If
                End If

                '03.03.2020
                WTam = Replace(Replace(SCampos(1), "#", ""), "@", "")

                ' The target name has "#" and "@" stripped before the lookup, so "#NOMCLI" and
                ' "@NOMCLI" both address the text box NOMCLI. When no such box exists, the ElseIf
                ' chain tries the other kinds of target instead.
                If Existe_Texto(WTam) Then

                    'Pasamos a un contro tipo texto
                    Txt = Texto(WTam)

                    '02.12.2010
                    If Copiando_Dt_Mk Then
                        ' While Copiando_Dt_Mk is set, a target that Es_Del_Fichero reports as
                        ' belonging to the file is skipped. Copying then leaves that value
                        ' untouched.
                        If Es_Del_Fichero(WTam, "") Then
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If
                    End If

                    '01.10.2014
                    If Txt.Lis <> "" Then
                        ' A text box tied to a grid through Lis is not written while that grid is
                        ' the one being edited with grid changes disabled, or while copying is in
                        ' progress.
                        If (Gi.Item(Txt.Lis) = Editando_NumGrid And Deshabilita_Cambio_Grid) Or Copiando_Dt_Mk Then
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If
                    End If

                    '23.09.2024
                    If WTam = "ACCIONES" And Pantalla = "U-CFG-ACC" Then
                        ' The ACCIONES box on U-CFG-ACC receives the expression text itself,
                        ' unevaluated, so a stored action string is kept as typed.
                        ValorA = SCampos(2)
                    Else
                        ValorA = Procesa_Funcion(SCampos(2))
                    End If

                    ' "|" separates fields, as the ENABLE-TXT usage message shows. A result that
                    ' needs a literal pipe is written as "[p]" and only turned into "|" here,
                    ' after all splitting is done.
                    ValorA = Replace(ValorA, "[p]", "|")


                    ' Logs each evaluated function result when debug logging is on. Plain values
                    ' are not logged.
                    If Depura_Fic Then
                        If InStr(Parametros, "FUN-", CompareMethod.Binary) > 0 Then
                            Depura("        Resultado de " & SCampos(2) & ":" & ValorA, False)
                        End If
                    End If

                    ' Applies only when the box has a MaxLength and the result is longer. For
                    ' example, with MaxLength 5 and result "123456" in a numeric box, the value is
                    ' cut to "12345". The numbers differ by far more than 1, so the warning is
                    ' shown.
                    If Txt.MaxLength > 0 And Len(ValorA) > Txt.MaxLength Then

                        'Retocamos el valor
                        Truncado = True
                        ' Keeps the full uncut text so the warning can show what was lost.
                        ParametrosDestAnt = ValorA

                        If Txt.Tip = "N" Then

                            If IsNumeric(ValorA) Then

                                ' A value in exponent notation is not cut at all and is not
                                ' reported.
                                If InStr(ValorA, "E", CompareMethod.Binary) > 0 Then
                                    Truncado = False
                                Else
                                    ValorA = Mid(ValorA, 1, Txt.MaxLength)
                                End If

                                ' When cutting only drops trailing decimal digits, the number
                                ' changes by less than 1 and the cut stays silent. Cutting integer
                                ' digits always triggers the warning.
                                If Abs(Valor_00(ValorA) - Valor(ValorA)) < 1 Then
                                    Truncado = False
                                End If

                            End If
                        Else
                            ' Non-numeric boxes are cut to MaxLength characters with no numeric
                            ' check, so any overflow is reported.
                            ValorA = Mid(ValorA, 1, Txt.MaxLength)
                        End If

                        If Truncado Then
                            MsgBox("AVISO: El texto " & Chr(13) & ParametrosDestAnt & Chr(13) & " ha sido truncado por exceso de tamaño" & Chr(13) & "Texto de pantalla : " & WTam, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                            ' A modal message box takes focus away, so focus goes back to the last
                            ' entered text box when one is recorded.
                            If Ultimo_Txt <> "" Then
                                Texto(Ultimo_Txt).Focus()
                            End If
                        End If
                    End If

                    '06.05.2020
                    If Not Buscando Then

                        ' During a search the value is written raw. Otherwise numeric boxes are
                        ' formatted with their Formato through mk_edit, and date boxes through
                        ' mk_fec.
                        If MTxt(ITxt.Item(WTam)).Tip = "N" Then
                            ' "no-valor" is a sentinel meaning "leave the box as it is".
                            ' CALCULAPES returns it when PESMANUAL is "S", so it must pass through
                            ' formatting unchanged.
                            If ValorA <> "no-valor" Then ValorA = Comun_Publico.mk_edit(Txt.Formato, ValorA, False)
                        End If

                        If MTxt(ITxt.Item(WTam)).Tip = "F" Then
                            ValorA = Comun_Publico.mk_fec(ValorA)
                        End If

                    End If

                    ' The sentinel suppresses the write entirely, so the box keeps its previous
                    ' text.
                    If ValorA <> "no-valor" Then MTxt(ITxt.Item(WTam)).Text = ValorA

                    If Haciendo_Scr_Defecto Then
                        ' Records each target changed while defaults are being applied, each name
                        ' followed by a comma. Two assignments give, for example,
                        ' "NOMCLI,DIRCLI,".
                        Defecto_Enlazados_Cambiados = Defecto_Enlazados_Cambiados & WTam & ","
                    End If

                    '14.10.2010
                    If Actualizando_Cuadro Then
                        ' While a panel is being refreshed, writing into a box tied to a grid
                        ' raises Estaba_En_Campo_Grid for the refresh code to read.
                        If Not Nada(MTxt(ITxt.Item(WTam)).Lis, False) Then
                            Estaba_En_Campo_Grid = True
                        End If
                    End If


                ElseIf Mid(Parametros, 1, 3) = "!D-" Or Mid(Parametros, 1, 3) = "#D-" Then
                    ' For "!D-name" or "#D-name", characters 4 to 23 of the first field form the
                    ' key in Fila_Comun. For example, "!D-CLIENTE|..." stores the evaluated
                    ' expression under "CLIENTE".
                    Fila_Comun.Item(Mid(Get_Campos(Parametros)(1), 4, 20)) = Procesa_Funcion(SCampos(2))
                ElseIf Mid(Parametros, 1, 3) = "!N-" Or Mid(Parametros, 1, 3) = "#N-" Then
                    ' "!N-3|expr" stores the numeric value of expr in slot 3 of Num_Comun. The
                    ' slot number is the Val of characters 4 onward.
                    Num_Comun(Val(Mid(Get_Campos(Parametros)(1), 4, 20))) = Valor(Procesa_Funcion(SCampos(2)))
                ElseIf Mid(Parametros, 1, 3) = "!T-" Or Mid(Parametros, 1, 3) = "#T-" Then
                    ' The "!T-n" form stores the evaluated text in slot n of Txt_Comun, without
                    ' numeric conversion.
                    Txt_Comun(Val(Mid(Get_Campos(Parametros)(1), 4, 20))) = Procesa_Funcion(SCampos(2))
                ElseIf Mid(Parametros, 1, 3) = "!L-" Or Mid(Parametros, 1, 3) = "#L-" Then

                    'Sacamos el nombre del grid
                    NomTxt = ""
                    ' The "!L-grid-column" form writes into a grid cell. CodP collects the grid
                    ' code from character 4 up to the next "-", so that "-" must be present. For
                    ' example, "!L-LIN-PRECIO|5" yields CodP "LIN". The code "___" means the main
                    ' list.
                    CodP = ""

                    Y = 4
                    Do While Mid(Parametros, Y, 1) <> "-"
                        CodP = CodP & Mid(Parametros, Y, 1)
                        Y = Y + 1
                    Loop

                    'Guardamos el grid destino de la asignación (cuando es diferente al actual)
                    If CodP = "___" Then

                        'Sacando la acción completa
                        Y = Y + 1

                        ' The column name runs from just after that "-" to the first delimiter or
                        ' to the end. The delimiters are * / ( ) double quote, backslash,
                        ' apostrophe, space, ; , : - + and |. For "!L-___-PRECIO|5" this gives
                        ' "PRECIO".
                        Do While (Y <= Len(Parametros)) And (InStr("*/()" & Chr(34) & Chr(92) & "' ;,:-+|", Mid(Parametros, Y, 1)) = 0)
                            NomTxt = NomTxt & Mid(Parametros, Y, 1)
                            Y = Y + 1
                        Loop

                        'Comprobamos que la celda destino puede contener el valor que le vamos a asignar
                        MaxS = 0
                        Verifico_Funciones = False

                        ' MaxS counts columns until the case-insensitive MappingName match, so it
                        ' ends as that column's position in the table style. When no column
                        ' matches, nothing is written and no message is shown.
                        For Each Col As FormattableTextBoxColumn In Lista.TableStyles(0).GridColumnStyles
                            If UCase(Col.MappingName) = UCase(NomTxt) Then
                                Verifico_Funciones = True
                                Exit For
                            End If
                            MaxS = MaxS + 1
                        Next

                        If Verifico_Funciones Then

                            If ListaDs.Tables.Count > 0 Then
                                If ListaDs.Tables.Item(0).Rows.Count > 0 Then

                                    ' The same current row number indexes both the grid cell and
                                    ' the dataset row. The expression is evaluated once for each
                                    ' write.
                                    Lista.Item(Lista.CurrentCell.RowNumber, MaxS) = Procesa_Funcion(SCampos(2))
                                    ListaDs.Tables.Item(0).Rows.Item(Lista.CurrentCell.RowNumber).Item(NomTxt) = Procesa_Funcion(SCampos(2))

                                    ' AcceptChanges marks the edited row as unchanged, so the
                                    ' assignment itself is not pending as a dataset modification.
                                    ListaDs.Tables(0).AcceptChanges()

                                    '11/11/2024
                                    WCod = Lista.Aac

                                    ' After the cell is written, the list's Aac action string runs
                                    ' when one is set.
                                    If WCod <> "" Then
                                        Procesa_Acciones(WCod)
                                    End If

                                End If
                            End If

                        End If

                    Else

                        ' Z, looked up from Gi with the grid code, indexes both Grid and GridDs in
                        ' the rest of this path.
                        Z = Gi.Item(CodP)


                        'Sacando la acción completa
                        Y = Y + 1

                        Do While (Y <= Len(Parametros)) And (InStr("*/()" & Chr(34) & Chr(92) & "' ;,:-+|", Mid(Parametros, Y, 1)) = 0)
                            NomTxt = NomTxt & Mid(Parametros, Y, 1)
                            Y = Y + 1
                        Loop

                        'Comprobamos que la celda destino puede contener el valor que le vamos a asignar
                        MaxS = 0
                        Verifico_Funciones = False

                        For Each Col As FormattableTextBoxColumn In Grid(Z).TableStyles(0).GridColumnStyles
                            If UCase(Col.MappingName) = UCase(NomTxt) Then
                                Verifico_Funciones = True
                                Exit For
                            End If
                            MaxS = MaxS + 1
                        Next

                        If Verifico_Funciones Then

                            If GridDs(Z).Tables.Count > 0 Then
                                If GridDs(Z).Tables(0).Rows.Count > 0 Then

                                    '17.01.2018: Enmascaramos el error
                                    Try
                                        ' Any error from either write is swallowed. AcceptChanges
                                        ' and the grid's Aac action still run afterwards.
                                        Grid(Z).Item(Grid(Z).CurrentCell.RowNumber, MaxS) = Procesa_Funcion(SCampos(2))
                                        GridDs(Z).Tables(0).Rows.Item(Grid(Z).CurrentCell.RowNumber).Item(NomTxt) = Procesa_Funcion(SCampos(2))
                                    Catch ex As Exception
                                    End Try

                                    GridDs(Z).Tables(0).AcceptChanges()

                                    '11/11/2024
                                    WCod = Grid(Z).Aac

                                    If WCod <> "" Then
                                        Procesa_Acciones(WCod)
                                    End If

                                End If
                            End If

                        End If
                    End If

                ElseIf Mid(Parametros, 1, 3) = "!O-" Then

                    ' Only PAR1 to PAR5 are recognised, each going to the matching Comm_Par
                    ' variable. Any other name after "!O-" is ignored without a message.
                    If Mid(Get_Campos(Parametros)(1), 4, 20) = "PAR1" Then
                        Comm_Par1 = Procesa_Funcion(SCampos(2))
                    End If
                    If Mid(Get_Campos(Parametros)(1), 4, 20) = "PAR2" Then
                        Comm_Par2 = Procesa_Funcion(SCampos(2))
                    End If
                    If Mid(Get_Campos(Parametros)(1), 4, 20) = "PAR3" Then
                        Comm_Par3 = Procesa_Funcion(SCampos(2))
                    End If
                    If Mid(Get_Campos(Parametros)(1), 4, 20) = "PAR4" Then
                        Comm_Par4 = Procesa_Funcion(SCampos(2))
                    End If
                    If Mid(Get_Campos(Parametros)(1), 4, 20) = "PAR5" Then
                        Comm_Par5 = Procesa_Funcion(SCampos(2))
                    End If
                Else

                    ' "!ULTENF" targets the last entered text box. If that box no longer exists
                    ' the assignment is dropped without a message.
                    If Get_Campos(Parametros)(1) = "!ULTENF" Then

                        If Existe_Texto(Ultimo_Txt) Then
                            Texto(Ultimo_Txt).Text = Procesa_Funcion(SCampos(2))
                        End If

                    Else

                        '12.06.2021 En la configuración del archivo ACC, al cargar no se debe ejecutar BOT-PROTEGE-CFGACC y pondrá un texto que no
                        'corresponde
                        If Not Procesando_Comm_Pantalla_Acciones Then

                            'Comm_UCFGACC: 13.02.2019
                            If Get_Campos(Parametros)(1) = "Comm_UCFGACC" Then
                                ' The raw expression is stored unevaluated. The Comm_UCFGACC
                                ' exclusion above kept the arguments from being expanded for this
                                ' case.
                                Comm_UCFGACC = SCampos(2)
                            Else
                                ' Reached only when no target form matched and the screen-actions
                                ' flag is off. The message shows the original call text so the
                                ' author can find it.
                                MsgBox("AVISO: No existe el texto destino de la asignación : " & LParametros_Llamada, vbCritical + vbSystemModal)
                                If Ultimo_Txt <> "" Then
                                    Texto(Ultimo_Txt).Focus()
                                End If

                            End If
                        End If

                    End If
                End If
                ' ASIGNACION always returns "", whichever target was used.
                Procesa_Funcion_01 = ""
                Exit Function

            ' CONDVALORS= has the form "conditions|then-actions|else-actions". Every condition
            ' must hold for the then list to run. CONDVALORO= below is the counterpart where any
            ' single condition suffices.
            Case "CONDVALORS="
                ' Field references in the conditions are expanded here. The action lists are later
                ' re-read from the unexpanded Parametros, so their references are expanded only
                ' when each action runs.
                Parametros_P = Traduce_Campos(Parametros, False)

                SCampos = Get_Campos(Parametros_P)

                'Calculo de los SCampos
                Verifico_Funciones = True

                'Nuevo  introducido para permitir bifurcar hacia varios sitios dentro del fichero en el mismo IF
                SCamposI = Get_Partes(SCampos(1))

                '28/10/2010

                For II = 1 To UBound(SCamposI)

                    ' Each condition part is split again into "left|operator|right".
                    SCampos = Get_Campos(SCamposI(II))

                    '09.03.2022
                    If UBound(SCampos) < 3 Then
                        ' A condition with fewer than three fields aborts the whole command and
                        ' returns "" with no action run. The warning appears only when a
                        ' development flag is on.
                        If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                            MsgBox("AVISO: Número de campos inválido en " & SCamposI(II), vbCritical + vbSystemModal)
                            If Ultimo_Txt <> "" Then
                                Texto(Ultimo_Txt).Focus()
                            End If
                            Procesa_Funcion_01 = ""
                            Exit Function
                        Else
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If
                    End If

                    '11.03.2022 : Si alguno de los campos es una llamada a función la ejecutamos
                    If InStr(SCampos(1), "FUN-", CompareMethod.Binary) > 0 Or InStr(SCampos(1), "BOT-", CompareMethod.Binary) > 0 Then
                        ' A side that contains "FUN-" or "BOT-" is evaluated first, so the
                        ' comparison uses its result rather than the call text.
                        SCampos(1) = Procesa_Funcion(SCampos(1))
                    End If

                    If InStr(SCampos(3), "FUN-", CompareMethod.Binary) > 0 Or InStr(SCampos(3), "BOT-", CompareMethod.Binary) > 0 Then
                        SCampos(3) = Procesa_Funcion(SCampos(3))
                    End If

                    '28/10/2010
                    'Si no se cumple alguna condición reiniciamos
                    If (Comun_Publico.Nada(SCampos(1), True) And IsNumeric(SCampos(3))) _
                          Or (Comun_Publico.Nada(SCampos(3), True) And IsNumeric(SCampos(1))) _
                          Or (IsNumeric(SCampos(1)) And IsNumeric(SCampos(3))) Then

                        ' In the numeric path, an "=" test fails outright when a side is
                        ' non-numeric, not empty, and its whole upper-cased text sorts between "A"
                        ' and "Z". Such text is then never compared as a number.
                        If Not IsNumeric(SCampos(3)) And Len(SCampos(3)) > 0 And SCampos(2) = "=" Then
                            If UCase(Mid(SCampos(3), 1)) >= "A" And UCase(Mid(SCampos(3), 1)) <= "Z" Then
                                Verifico_Funciones = False
                                Exit For
                            End If
                        End If


                        '20/11/2010
                        If Not IsNumeric(SCampos(1)) And Len(SCampos(1)) > 0 And SCampos(2) = "=" Then
                            If UCase(Mid(SCampos(1), 1)) >= "A" And UCase(Mid(SCampos(1), 1)) <= "Z" Then
                                Verifico_Funciones = False
                                Exit For
                            End If
                        End If

                        ' Numeric comparison applies when both sides are numeric, or when one is
                        ' numeric and the other is empty according to Nada. Any operator not
                        ' listed here leaves the condition counted as met.
                        Select Case SCampos(2)
                            Case "="
                                If Valor(Valor(SCampos(1))) = Valor(SCampos(3)) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case "<"
                                If Valor(SCampos(1)) < Valor(SCampos(3)) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case ">"
                                If Valor(SCampos(1)) > Valor(SCampos(3)) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case "<="
                                If Valor(SCampos(1)) <= Valor(SCampos(3)) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case ">="
                                If Valor(SCampos(1)) >= Valor(SCampos(3)) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case "<>"
                                If Valor(SCampos(1)) <> Valor(SCampos(3)) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                        End Select
                    Else
                        ' Text comparison applies otherwise, and only =, <, > and <> are tested. A
                        ' condition using <= or >= on text is therefore counted as met.
                        Select Case SCampos(2)
                            Case "="
                                If SCampos(1) = SCampos(3) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case "<"
                                If SCampos(1) < SCampos(3) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case ">"
                                If SCampos(1) > SCampos(3) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                            Case "<>"
                                If SCampos(1) <> SCampos(3) Then
                                Else
                                    Verifico_Funciones = False
                                    Exit For
                                End If
                        End Select
                    End If
                Next

                ' Conditions held, so the then list in field 2 runs part by part. Funcion_01 keeps
                ' the last part's result. Cancela_Bot stops the remaining parts.
                If Verifico_Funciones Then
                    SCampos = Get_Campos(Parametros)
                    If UBound(SCampos) < 2 Then
                        MsgBox("Error en la instrucción: " & Parametros, vbCritical + vbSystemModal)
                        If Ultimo_Txt <> "" Then
                            Texto(Ultimo_Txt).Focus()
                        End If
                        Exit Select
                    End If

                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                        If Cancela_Bot Then Exit Select
                    Next
                Else
                    ' Conditions failed. The else list in field 3 is required: without it an error
                    ' message is shown even though a false condition is a normal outcome.
                    SCampos = Get_Campos(Parametros)
                    If UBound(SCampos) > 2 Then
                        SCamposI = Get_Partes(SCampos(3))
                        For II = 1 To UBound(SCamposI)
                            Funcion_01 = Procesa_Funcion(SCamposI(II))
                            If Cancela_Bot Then Exit Select
                        Next
                    Else
                        MsgBox("Error en la instrucción: " & Parametros, vbCritical + vbSystemModal)
                        If Ultimo_Txt <> "" Then
                            Texto(Ultimo_Txt).Focus()
                        End If
                    End If
                End If

            ' CALCULAFOR= expands field references and returns the formula's value from Calcula. A
            ' development-mode warning is shown when the formula contains FUN-SELECCIONA.
            Case "CALCULAFOR="

                '02.04.2012
                If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And InStr(Parametros, "FUN-SELECCIONA", CompareMethod.Binary) > 0 Then MsgBox("AVISO IMPORTANTE: NO DEBE USARSE FUN-CALCULAFOR CON FUN-SELECCIONA " & Chr(13) & Chr(10) & LParametros_Llamada)

                ' FUN-EXTRAE and FUN-REEMPLAZ calls are expanded by Traduce_Funciones after field
                ' expansion, so Calcula receives their results rather than the call text.
                If InStr(Parametros, "FUN-EXTRAE", CompareMethod.Binary) > 0 Or InStr(Parametros, "FUN-REEMPLAZ", CompareMethod.Binary) > 0 Then
                    Parametros_P = Traduce_Funciones(Traduce_Campos(Parametros, False))
                Else
                    Parametros_P = Traduce_Campos(Parametros, False)
                End If

                Procesa_Funcion_01 = Calcula(Parametros_P)
                Exit Function


            Case "CCOLOR-TXT="

                'I/ 3
                Parametros = Replace(Parametros, "!ULTENF", Ultimo_Txt)

                ' "!ULTENF" is swapped for the last entered box name before expansion. When no box
                ' was entered, the first field ends up empty, which the check below catches.
                Parametros_P = Traduce_Campos(Parametros, False)

                ' CCOLOR-TXT= takes triplets of "textbox|background|foreground".
                SCampos = Get_Campos(Parametros_P)

                If SCampos(1) = "" Then
                    Depura("FUN-CCOLOR-TXT= parámetros en blanco. !ULTENF en blanco.", False)
                    Procesa_Funcion_01 = ""
                    Exit Function
                End If

                ' Steps through the triplets. For example, six fields give i = 1 and 4. Each
                ' colour is resolved by MiColor with the box name and the screen as context.
                For i = 1 To UBound(SCampos) Step 3

                    Texto(SCampos(i)).BackColor = MiColor(SCampos(i + 1), "TEXTO " & Texto(SCampos(i)).Nombre, Pantalla)
                    Texto(SCampos(i)).ForeColor = MiColor(SCampos(i + 2), "TEXTO " & Texto(SCampos(i)).Nombre, Pantalla)
                Next


            Case "COND-NUEVA="
                ' COND-NUEVA= has the form "grid|insert-actions|other-actions". The second list is
                ' optional and is skipped when absent.
                SCampos = Get_Campos(Parametros)

                'Insertar
                If Grid_Insert(Gi.Item(SCampos(1))) Then  'Buscamos si es de insertar
                    ' Grid_Insert reports whether the named grid is in insert mode. Results of
                    ' these actions are not kept in Funcion_01.
                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    If UBound(SCampos) >= 3 Then
                        SCamposI = Get_Partes(SCampos(3))
                        For II = 1 To UBound(SCamposI)
                            Procesa_Funcion(SCamposI(II))
                        Next
                    End If
                End If

            Case "TOTAL--LIS="
                'I/ 3
                SCampos = Get_Campos(Parametros)
                ' TOTAL--LIS= has the form "grid|column|..." and returns Total_Ds rounded to
                ' Numero decimals. The default is 2 decimals, and each later rule overrides the
                ' earlier ones.
                Numero = 2

                If Existe_Texto(SCampos(2)) Then
                    ' A matching text box with Formato "D" takes decimals from the DEC parameter.
                    ' Formato "3" takes 3 decimals.
                    If Texto(SCampos(2)).Formato = "D" Then
                        Numero = Par("DEC")
                    End If
                    If Texto(SCampos(2)).Formato = "3" Then
                        Numero = 3
                    End If
                End If

                'PESO
                If SCampos(2) = "PESO" Or Mid(SCampos(2), 1, 3) = "PES" Then Numero = 3

                ' A column named PESO or starting with "PES" forces 3 decimals. For example,
                ' "PESNET" uses 3 even when its box has Formato "D". On screen U-ART-EYS, a call
                ' mentioning CANTIDAD then takes the DECC parameter instead.
                If Pantalla = "U-ART-EYS" Then
                    If InStr(Parametros, "CANTIDAD", CompareMethod.Binary) > 0 Then
                        Numero = Par("DECC")
                    End If
                End If

                ' The grid code "---" totals the main list's dataset. Any other code totals the
                ' dataset that Gi maps it to.
                If SCampos(1) = "---" Then
                    Procesa_Funcion_01 = Total_Ds(ListaDs, SCampos(2), SCampos(3), Numero)
                Else

                    Procesa_Funcion_01 = Total_Ds(GridDs(Gi.Item(SCampos(1))), SCampos(2), SCampos(3), Numero)
                End If
                Exit Function


            Case "SIVALOR0-1="
                'I/ 3
                Parametros_P = Traduce_Campos(Parametros, False)
                ' SIVALOR0-1= expands and evaluates its argument and returns "1" when the numeric
                ' value is 0. Otherwise it returns the evaluated text unchanged: "12" stays "12"
                ' and "0" becomes "1".
                Parametros_P = Procesa_Funcion(Parametros_P)

                '21.09.2022
                If Valor(Parametros_P) = 0 Then
                    Procesa_Funcion_01 = "1"
                Else
                    Procesa_Funcion_01 = Parametros_P
                End If
                Exit Function


            Case "ACTUCUADRO="
                'I/ 3
                Dim Gr As New MiGroupBox
                ' ACTUCUADRO= has the form "panel-column|textbox". It checks the radio button in a
                ' group box whose first action value equals the text box's text, running each
                ' radio's deselect and select actions.
                Dim Radio As New MiRadioButton

                SCampos = Get_Campos(Parametros)

                ' The Caption of the named Cuadros column encodes the location. Characters 1-2
                ' give the 1-based tab and characters 3-7 give the control index. For example, a
                ' caption starting "0200012" means tab 2, control 12. Tab 0 means the control sits
                ' directly on the form.
                Pest = CShort(Val(Mid(Cuadros.Columns.Item(SCampos(1)).Caption, 1, 2)))
                II = CShort(Val(Mid(Cuadros.Columns.Item(SCampos(1)).Caption, 3, 5)))

                If Pest > 0 Then

                    ' When the control at the recorded index is not a group box, the page is
                    ' searched for a group box named like the panel column. If none is found the
                    ' command returns "".
                    If InStr((Tab.TabPages.Item(Pest - 1).Controls.Item(II).GetType.ToString), "MiGroupBox", CompareMethod.Binary) > 0 Then
                        'Pasamos el control a objetos visuales
                        Gr = CType(Tab.TabPages.Item(Pest - 1).Controls.Item(II), MiGroupBox)
                    Else

                        'Buscamos el control en la pestaña
                        Verifico_Funciones = False
                        For Z = 0 To Tab.TabPages.Item(Pest - 1).Controls.Count - 1
                            If InStr((Tab.TabPages.Item(Pest - 1).Controls.Item(Z).GetType.ToString), "MiGroupBox", CompareMethod.Binary) > 0 Then
                                If Tab.TabPages.Item(Pest - 1).Controls.Item(Z).Name = SCampos(1) Then
                                    II = Z
                                    Gr = CType(Tab.TabPages.Item(Pest - 1).Controls.Item(II), MiGroupBox)
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                            End If
                        Next

                        If Not Verifico_Funciones Then
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If

                    End If
                Else
                    'Pasamos el control a objetos visuales
                    Gr = CType(Me.Controls.Item(II), MiGroupBox)
                End If

                'Pasamos a control radio
                Txt = Texto(SCampos(2))

                ' Stays True unless a radio with a foreign name is met on screen M-TLV. In that
                ' case every matching group box is searched below instead.
                Verifico_Funciones = True

                ' Each child of the group box is treated as a radio button.
                For Each Radio In Gr.Controls

                    If InStr(Radio.Name, Txt.Name, CompareMethod.Binary) = 0 And (Pantalla = "M-TLV") Then
                        Verifico_Funciones = False
                        Exit For
                    End If
                    ' A checked radio is cleared first and its Des actions run. A radio that is
                    ' already correct is therefore unchecked and then rechecked, so both its Des
                    ' and Act actions run again.
                    If Radio.Checked Then
                        Radio.Checked = False
                        If Not (Nada(Radio.Des, False)) Then
                            Procesa_Acciones(Radio.Des)
                        End If
                    End If
                    ' The second field of the radio's first action part is the value it stands
                    ' for. For example, a first part whose second field is "A" selects that radio
                    ' when the text box holds "A".
                    Parametros_P = Get_Partes(Radio.Act)(1)
                    If Not Radio.Checked And Get_Campos(Parametros_P)(2) = Txt.Text Then
                        Radio.Checked = True
                        Procesa_Acciones(Radio.Act)
                    End If

                Next


                '24.03.2020
                If Verifico_Funciones Then

                Else

                    '02.12.2015: Si no hay grid, al cambio de pestaña no se actualiza con otra pestaña distinta a la actual
                    If Tab Is Nothing Then

                        ' Without tab pages, every group box on the form whose name contains the
                        ' text box name is refreshed the same way.
                        For Each WControl As Control In Me.Controls

                            If InStr(WControl.GetType.ToString, "MiGroupBox", CompareMethod.Binary) > 0 Then
                                If InStr(WControl.Name, Txt.Name, CompareMethod.Binary) <> 0 Then

                                    For Each Radio In WControl.Controls

                                        If Radio.Checked Then
                                            Radio.Checked = False
                                            If Not (Nada(Radio.Des, False)) Then
                                                Procesa_Acciones(Radio.Des)
                                            End If
                                        End If

                                        Parametros_P = Get_Partes(Radio.Act)(1)
                                        If Not Radio.Checked And Get_Campos(Parametros_P)(2) = Txt.Text Then
                                            Radio.Checked = True
                                            Procesa_Acciones(Radio.Act)
                                        End If

                                    Next

                                End If
                            End If

                        Next

                    Else

                        ' With tab pages, group boxes on every page are searched, not only the
                        ' current one, so hidden pages stay in step.
                        For Each WPage As TabPage In Tab.TabPages

                            For Each WControl As Control In WPage.Controls

                                If InStr(WControl.GetType.ToString, "MiGroupBox", CompareMethod.Binary) > 0 Then
                                    If InStr(WControl.Name, Txt.Name, CompareMethod.Binary) <> 0 Then

                                        For Each Radio In WControl.Controls

                                            If Radio.Checked Then
                                                Radio.Checked = False
                                                If Not (Nada(Radio.Des, False)) Then
                                                    Procesa_Acciones(Radio.Des)
                                                End If
                                            End If

                                            Parametros_P = Get_Partes(Radio.Act)(1)
                                            If Not Radio.Checked And Get_Campos(Parametros_P)(2) = Txt.Text Then
                                                Radio.Checked = True
                                                Procesa_Acciones(Radio.Act)
                                            End If

                                        Next

                                    End If
                                End If

                            Next

                        Next
                    End If

                End If


            Case "SI-ES-PEST="
                'I/ 2


                SCampos = Get_Campos(Parametros)
                'Antes comparación iba Mid(SCampos(1), Len(SCampos(1)), 1), ponemos una solución provisional para
                'el caso de dos dígitos de pestañas en cuadros. Se debería crear automáticamente un archivo para
                'cada cuadro a la nueva forma de nomenclatura de cuadros (19.02.2019)
                If Val(SCampos(1)) = Tab_Act() + 1 Then
                    ' SI-ES-PEST= runs its action list when the given 1-based tab number matches
                    ' the current tab. Tab_Act() is 0-based, so "2" matches when it returns 1. Val
                    ' accepts two-digit tab numbers.
                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                End If

            Case "COND-ALTAS="
                ' COND-ALTAS= runs field 1's actions while adding a record and field 2's
                ' otherwise. Both fields are expected.
                SCampos = Get_Campos(Parametros)
                'sufijo A
                If Es_Alta Then
                    SCamposI = Get_Partes(SCampos(1))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                End If

            Case "IMAVISIBLE="

                ' IMAVISIBLE= takes pairs of "image-index|SI or NO", for example "3|NO|5|SI". Any
                ' other word leaves the image as it is.
                SCampos = Get_Campos(Parametros)

                ' The loop stops at UBound-1, so an unpaired last field is ignored. An index
                ' beyond MIma or an empty slot is skipped without a message.
                For i = 1 To UBound(SCampos) - 1 Step 2

                    If SCampos(i + 1) = "NO" Then
                        If UBound(MIma) >= SCampos(i) Then
                            If MIma(SCampos(i)) IsNot Nothing Then
                                MIma(SCampos(i)).Visible = False
                            End If
                        End If
                    End If

                    If SCampos(i + 1) = "SI" Then
                        If UBound(MIma) >= SCampos(i) Then
                            If MIma(SCampos(i)) IsNot Nothing Then
                                MIma(SCampos(i)).Visible = True
                            End If
                        End If
                    End If

                Next

            Case "BOTVISIBLE="

                ' BOTVISIBLE= takes pairs of "button|SI or NO". An unknown button produces a
                ' message, and the remaining pairs are still processed.
                SCampos = Get_Campos(Parametros)

                For i = 1 To UBound(SCampos) - 1 Step 2


                    If Existe_Boton(SCampos(i)) Then

                        Bot = Boton(SCampos(i))

                        If SCampos(i + 1) = "NO" Then
                            Bot.Visible = False
                        End If

                        If SCampos(i + 1) = "SI" Then
                            Bot.Visible = True
                        End If

                    Else
                        MsgBox("No existe el botón " & SCampos(i), vbCritical + vbSystemModal)
                        If Ultimo_Txt <> "" Then
                            Texto(Ultimo_Txt).Focus()
                        End If
                    End If

                Next

            Case "COND-MODIF="
                ' COND-MODIF= runs field 1's actions while modifying a record and field 2's
                ' otherwise.
                SCampos = Get_Campos(Parametros)
                If Es_Modi Then
                    SCamposI = Get_Partes(SCampos(1))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                End If

            Case "ENABLE-TXT="
                'I/ 2

                Parametros_P = Traduce_Campos(Parametros, False)

                ' ENABLE-TXT= has the form "textbox|S or N". "S" or "SI" makes the box editable
                ' and sets CambiadoEnable. Any other value makes it read-only and leaves
                ' CambiadoEnable as it was.
                SCampos = Get_Campos(Parametros_P)

                If UBound(SCampos) < 2 Then
                    MsgBox("Uso : (FUN-ENABLE-TXT=TEXTO|S) o (FUN-ENABLE-TXT=TEXTO|N)")
                    Exit Select
                End If

                If SCampos(2) = "S" Or SCampos(2) = "SI" Then
                    Texto(SCampos(1)).ReadOnly = False
                    Texto(SCampos(1)).CambiadoEnable = True
                Else
                    Texto(SCampos(1)).ReadOnly = True
                End If

                ' The box is recoloured after the change so its appearance matches the new
                ' ReadOnly state.
                Color_Texto(Texto(SCampos(1)), False)

            Case "CALCULAPES="

                ' CALCULAPES= returns a weight. A "#P" still present in any case means a reference
                ' that was not translated, so 0 is returned straight away.
                If InStr(UCase(Parametros), "#P") > 0 Then
                    Procesa_Funcion_01 = 0
                    Exit Function
                End If

                ' Functions are expanded before fields here, the opposite order to CALCULAFOR=.
                Parametros_P = Traduce_Funciones(Parametros)

                Parametros_P = Traduce_Campos(Parametros_P, False)

                'CALCULAPES=#P-xxxx,ESTADO,CANTIDAD, ANCHO , LARGO ,ALTO, UNIDAD DE MEDIDA.

                SCampos = Get_Campos(Parametros_P)
                ' Grows the field array to index 21, keeping existing fields. Fields the caller
                ' omitted are read as Nothing instead of raising an index error.
                ReDim Preserve SCampos(21)

                'PESO TOTAL
                Numero = 0

                ' WCod is the detail suffix that names this screen's weight box "PES" & WCod. It
                ' is derived from Fic via Set_Eor and Set_Fic_Det.
                WDesc = Set_Eor(Fic)
                WCod = Set_Fic_Det(Fic, WDesc)

                ' A manually entered weight wins: "no-valor" makes ASIGNACION leave the weight box
                ' unchanged.
                If TextoText("PESMANUAL") = "S" Then
                    Procesa_Funcion_01 = "no-valor"
                    Exit Function
                End If

                '01.09.2022 : si calculo por medida y alguna de ellas no viene informada : peso manual
                If Par("CALPES") <> "MED" And SCampos(2) = "" Or (Valor(SCampos(8)) = 0 And Valor(SCampos(9)) = 0 And Valor(SCampos(10)) = 0) Then

                    ' The condition reads as (CALPES not "MED" And field 2 empty) Or (fields 8, 9
                    ' and 10 all zero), because And binds tighter than Or. In that case the weight
                    ' is quantity (field 3) times unit weight (field 4). For example, 4 × 2.5
                    ' gives 10.
                    Numero = Valor(SCampos(3)) * Valor(SCampos(4))

                    If Valor(SCampos(4)) = 0 Then
                        Numero = Valor(TextoText("PES" & WCod))
                    End If


                    '01.10.2024
                    If Par("CALPESAUT") = "S" And SCampos(13) <> "" And Valor(SCampos(4)) = 0 Then

                        ' When CALPESAUT is "S", a lot is given in field 13 and no unit weight was
                        ' passed, the weight per unit comes from the first matching receipt row in
                        ' VI_XEYS for that article and lot. Single quotes in both values are
                        ' doubled inside the literals.
                        Sql = "SELECT ISNULL(PESO/CANTIDAD,0) FROM VI_XEYS WHERE EOR = 'R' AND SRE <> 'REGUL' AND SUBSTRING(DOC,1,2) IN ('AL', 'FA') AND ARTICULO = '" & Replace(SCampos(1), "'", "''") & "' AND LOTE = '" & Replace(SCampos(13), "'", "''") & "' AND CANTIDAD <> 0 "

                        Dim Ds01 As DataSet = Datos.Sel(Sql, "", "", False, False, "", "", False)

                        ' Only the first row is used. With no rows, the weight found so far is
                        ' kept.
                        If Ds01.Tables(0).Rows.Count > 0 Then
                            Numero = Valor(SCampos(3)) * Valor(Ds01.Tables(0).Rows(0).Item(0))
                        End If

                    End If

                    ' For one configured company, when MEDART starts with "M" the weight is taken
                    ' from the weight box after the call to Boton with "METROS".
                    If Empresa("TORREZO") Then
                        If Mid(TextoText("MEDART"), 1, 1) = "M" Then
                            Boton("METROS")
                            Numero = Valor(TextoText("PES" & WCod))
                        End If
                    End If

                Else

                    ' Dimensions in fields 5 to 7 are rounded to the number of decimals given in
                    ' field 11 before any formula uses them.
                    SCampos(5) = F_Redon(SCampos(5), Val(SCampos(11)), True)
                    SCampos(6) = F_Redon(SCampos(6), Val(SCampos(11)), True)
                    SCampos(7) = F_Redon(SCampos(7), Val(SCampos(11)), True)

                    ' Field 2 picks the formula, and the one- and two-digit spellings are
                    ' equivalent. For example, type 2 with quantity 10, dimensions 2 and 3 and
                    ' CONVM2 of 1 gives 60. Type 7 with quantity 4, dimensions 2 and 3 and CONVML
                    ' of 1 gives 20.
                    Select Case SCampos(2)
                        Case "01", "1"

                            Numero = Valor(SCampos(3)) * Valor(SCampos(5)) * Valor(SCampos(6)) * Valor(SCampos(7)) / Par("CONVM3")
                        Case "02", "2"
                            Numero = Valor(SCampos(3)) * Valor(SCampos(5)) * Valor(SCampos(6)) / Par("CONVM2")
                        Case "03", "3"
                            Numero = Valor(SCampos(3)) * Valor(SCampos(5)) / Par("CONVML")
                        Case "04", "4"
                            Numero = Valor(SCampos(3)) * Valor(SCampos(6)) / Par("CONVML")
                        Case "05", "5"
                            Numero = Valor(SCampos(3)) * 2 * Valor(SCampos(5)) / Par("CONVML")
                        Case "06", "6"
                            Numero = Valor(SCampos(3)) * 2 * Valor(SCampos(6)) / Par("CONVML")
                        Case "07", "7"
                            Numero = Valor(SCampos(3)) * (Valor(SCampos(5)) + Valor(SCampos(6))) / Par("CONVML")
                        Case "08", "8"
                            Numero = Valor(SCampos(3)) * (2 * Valor(SCampos(5)) + Valor(SCampos(6))) / Par("CONVML")
                        Case "09", "9"
                            Numero = Valor(SCampos(3)) * (Valor(SCampos(5)) + 2 * Valor(SCampos(6))) / Par("CONVML")
                        Case "10"
                            Numero = Valor(SCampos(3)) * (2 * Valor(SCampos(5)) + 2 * Valor(SCampos(6))) / Par("CONVML")
                        Case "11"
                            ' Type 11 reads two lengths from the article code itself, characters
                            ' 2-3 and 5-6. For a code like "X12Y34…", NumeroB is 12 and Numerof is
                            ' 34, and the weight is qty × (34 × dim5 + 12 × dim6) / CONVML.
                            NumeroB = Valor(Mid(SCampos(1), 2, 2))  'Largo art
                            Numerof = Valor(Mid(SCampos(1), 5, 2))  'Alto art
                            Numero = Valor(SCampos(3)) * (Numerof * Valor(SCampos(5)) + NumeroB * Valor(SCampos(6))) / Par("CONVML")

                        ' Type 12 is the perimeter formula of type 10 plus qty × DIXART × 8 /
                        ' CONVML when the article exists and DIXART is not zero. For example, qty
                        ' 2, dimensions 1 and 3, DIXART 0.5 and CONVML 1 give 16 + 8 = 24.
                        Case "12"
                            Numero = Valor(SCampos(3)) * (2 * Valor(SCampos(5)) + 2 * Valor(SCampos(6))) / Par("CONVML")

                            '17.05.2021
                            If Nada(SCampos(1), False) = False AndAlso Datos.Existe_Art(SCampos(1)) Then

                                ' Existe_Art was checked first, so the query reads row 0 of the
                                ' result without testing for an empty table.
                                Sql = "SELECT DIXART FROM ART WHERE CODART = '" & Replace(SCampos(1), "'", "''") & "'"

                                NumeroB = Valor_00(Datos.Sel(Sql, "", "", False, False, "", "", False).Tables(0).Rows(0).Item("DIXART"))

                                If NumeroB <> 0 Then
                                    Numero = Numero + Valor(SCampos(3)) * (NumeroB * 8 / Par("CONVML"))
                                End If

                            End If

                        ' An unknown type falls back on MEDART. "M2" gives an area formula, and
                        ' anything else gives volume over CONVM3.
                        Case Else
                            If TextoText("MEDART") = "M2" Then
                                Numero = Valor(SCampos(3)) * Valor(SCampos(5)) * Valor(SCampos(6)) / Par("CONVM2")
                            Else
                                Numero = Valor(SCampos(3)) * Valor(SCampos(5)) * Valor(SCampos(6)) * Valor(SCampos(7)) / Par("CONVM3")
                            End If
                    End Select


                End If

                ' Field 12 is a minimum. A positive weight below it is raised to it, while 0 stays
                ' 0 and a 0 minimum is ignored. For example, a minimum of 5 turns 3.2 into 5.
                If Numero < Val(SCampos(12)) And Val(SCampos(12)) <> 0 And Numero > 0 Then
                    Numero = Val(SCampos(12))
                End If


                '02.04.2023: Para el caso de devolución de productos al ser solitarariamente exclusivamente por cajas
                '         Participa en la factura se mostrará como unitarios o por cajas  con ETIQARTETX=1 , en ese caso
                '         si el precio viene calculado de la tarifa esté a cero, en el cálculo del peso sólo daríamos uno por caja por lo que le ponemos el peso indicado
                '         en el pedido
                If Par("ETIQARTETX") = "1" And Numero = 0 Then
                    ' When ETIQARTETX is "1" and no weight resulted, the weight already in the
                    ' weight box is returned.
                    Numero = Valor(TextoText("PES" & WCod))
                End If

                ' The Double is returned through implicit conversion to String.
                Procesa_Funcion_01 = Numero
                Exit Function

            'FUN-ACC-ACETXT
            Case "ACC-ACETXT="

                ' ACC-ACETXT= runs the Ace action string of the named text box. It does nothing
                ' while searching.
                If Not Buscando Then

                    Parametros_P = Traduce_Campos(Parametros, False)
                    SCampos = Get_Campos(Parametros_P)

                    Procesa_Acciones(Texto(SCampos(1)).Ace)
                End If

            Case "ACTU-LISTA="
                'I/ 3
                If Parametros = "LISTA" Then
                    ' ACTU-LISTA= with "LISTA" accepts the main list through Aceptar. Any other
                    ' argument is a grid code whose grid is reloaded through Actualiza_Grid.
                    Aceptar("", "", "")
                Else
                    Actualiza_Grid(Gi.Item(Parametros), True, "", True)
                End If

                ' On screen S-CLI, after reloading, rows whose CODCLI appears in the comma list in
                ' SELECCION get SEL = "S". For example, "C1,C7" marks those two clients. Rows not
                ' in the list are left as they were.
                If Pantalla = "S-CLI" Then
                    'ELIGES 08.10.2014

                    WCod = TextoText("SELECCION")
                    SCampos = Comun_Publico.Get_Campos_Coma(WCod)

                    For Each Fila As Object In GridDs(Gi.Item("CLI")).Tables(0).Rows

                        For i = 1 To UBound(SCampos)

                            If Comun_Publico.Cadena(Fila.Item("CODCLI")) = SCampos(i) Then
                                Fila.Item("SEL") = "S"
                            End If

                        Next
                    Next

                End If

            Case "ASIGNACIOE="
                'I/3

                Parametros_P = Traduce_Campos(Parametros, False)
                ' ASIGNACIOE= has the form "textbox|expression". It is a narrower assignment: text
                ' boxes only, no truncation check and no "no-valor" handling, and a read-only box
                ' is silently skipped.
                SCampos = Get_Campos(Parametros_P)


                If Existe_Texto(SCampos(1)) Then

                    'Pasamos a un contro tipo texto
                    Txt = Texto(SCampos(1))

                    'Si no puede introducir texto salimos
                    If Not Txt.ReadOnly Then

                        ValorA = Procesa_Funcion(SCampos(2))

                        '06.05.2020
                        If Not Buscando Then

                            If Txt.Tip = "N" Then
                                ValorA = Comun_Publico.mk_edit(Txt.Formato, ValorA, False)
                            End If

                            If Txt.Tip = "F" Then
                                ValorA = Comun_Publico.mk_fec(ValorA)
                            End If

                        End If

                        ' The same flag as in ASIGNACION is raised while a panel refresh writes
                        ' into a grid-linked box.
                        Txt.Text = ValorA
                        '14.10.2010
                        If Actualizando_Cuadro Then
                            If Not Nada(Txt.Lis, False) Then
                                Estaba_En_Campo_Grid = True
                            End If
                        End If
                    End If
                Else
                    ' Only a missing text box is reported. A read-only target produces no message.
                    MsgBox("AVISO: Error en el texto destino de la asignación : " & LParametros_Llamada, vbCritical + vbSystemModal)
                    If Ultimo_Txt <> "" Then
                        Texto(Ultimo_Txt).Focus()
                    End If
                End If
            Case "ENABLE-BOT="
                'I/ 2

                Parametros_P = Traduce_Campos(Parametros, False)

                ' ENABLE-BOT= has the form "button|S or N". Unlike ENABLE-TXT=, only "S" enables,
                ' so "SI" disables the button.
                SCampos = Get_Campos(Parametros_P)

                If SCampos(2) = "S" Then
                    Boton(SCampos(1)).Enabled = True
                Else
                    Boton(SCampos(1)).Enabled = False
                End If

            Case "BOTONTEXTO="
                'I/1

                'No se traduce por que suele llamar a una variable distinta y sólo queremos el texto

                SCampos = Get_Campos(Parametros)
                ' BOTONTEXTO= returns the caption of the named button.
                Procesa_Funcion_01 = Boton(SCampos(1)).Text
                Exit Function

            Case "TEXTOBOTON="

                'I/2
                'SE QUITA LA ! DEL MOTON

                SCampos = Get_Campos(Parametros)
                ' TEXTOBOTON= has the form "button|text". Only the text is expanded, because the
                ' button name is split from the raw arguments.
                Boton(SCampos(1)).Text = Traduce_Campos(SCampos(2), False)

            Case "COND-VITXT="
                'I/  No poner en objeto invisible para evitar problemas de desbordamiento de campos, sobre todo en un grid.

                SCampos = Get_Campos(Parametros)

                'Migración CONTA
                If SCampos(1) = "CAJDPC" And Tab.SelectedIndex <> 0 Then
                    ' COND-VITXT= has the form "textbox|visible-actions|hidden-actions". CAJDPC is
                    ' tested only on the first tab. On any other tab the command returns ""
                    ' without running either list.
                    Procesa_Funcion_01 = ""
                    Exit Function
                End If
                'Migración CONTA : Salvamos el contexto de Tabs
                If Tabs > 0 Then
                    ' A control's Visible reads False while its tab page is not shown. The text
                    ' box's own tab, taken from Campos_Tab as a 1-based number where 0 means no
                    ' tab, is therefore selected before testing. This changes the selected tab as
                    ' a side effect.
                    If Not Tab_Act() = Campos_Tab(Texto(SCampos(1)).Caption) - 1 And Not Campos_Tab(Texto(SCampos(1)).Caption) = 0 Then
                        Tab.SelectedIndex = Campos_Tab(Texto(SCampos(1)).Caption) - 1
                    End If
                End If

                If Texto(SCampos(1)).Visible Then
                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    SCamposI = Get_Partes(SCampos(3))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                End If

            Case "CARGATECLA="
                ' CARGATECLA= takes pairs of "column|caption" and writes each caption into the
                ' named column of Teclas. An unpaired last field is ignored.
                SCampos = Get_Campos(Parametros)

                'Recorremos los SCampos de 2 en 2 por los parámetros
                For i = 1 To UBound(SCampos) - 1 Step 2
                    'Cargamos el texto en el campo oportuno
                    Teclas.Columns.Item(SCampos(i)).Caption = SCampos(i + 1)
                Next

            ' DESACT-BOT= and ACTIVA-BOT= use the whole argument as one button name, without
            ' splitting or expansion.
            Case "DESACT-BOT="
                '26.03.2015
                Boton(Parametros).Enabled = False

            Case "CAMPO-MODI="

                ' CAMPO-MODI= has the form "(field)|then-actions|else-actions". The branch is
                ' chosen by whether Campos_Mod reports the field as modified.
                Parametros_P = Traduce_Campos(Parametros, False)
                SCampos = Get_Campos(Parametros_P)
                ' Parentheses are removed from the field name so "(NOMCLI)" and "NOMCLI" find the
                ' same Campos column.
                SCampos(1) = Replace(SCampos(1), "(", "")
                SCampos(1) = Replace(SCampos(1), ")", "")
                If Campos_Mod(Campos.Columns.Item(SCampos(1)).Caption) Then
                    Verifico_Funciones = True
                Else
                    Verifico_Funciones = False
                End If

                If Verifico_Funciones Then
                    ' As in CONDVALORS=, the action lists are re-read from the unexpanded
                    ' arguments. The else list is required when the field is unchanged.
                    SCampos = Get_Campos(Parametros)
                    If UBound(SCampos) < 2 Then
                        MsgBox("Error en la instrucción: " & Parametros, vbCritical + vbSystemModal)
                        If Ultimo_Txt <> "" Then
                            Texto(Ultimo_Txt).Focus()
                        End If
                        Exit Select
                    End If

                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    SCampos = Get_Campos(Parametros)
                    If UBound(SCampos) > 2 Then
                        SCamposI = Get_Partes(SCampos(3))
                        For II = 1 To UBound(SCamposI)
                            Funcion_01 = Procesa_Funcion(SCamposI(II))
                        Next
                    Else
                        MsgBox("Error en la instrucción: " & Parametros, vbCritical + vbSystemModal)
                        If Ultimo_Txt <> "" Then
                            Texto(Ultimo_Txt).Focus()
                        End If
                    End If
                End If

            Case "ACTIVA-BOT="
                Boton(Parametros).Enabled = True

            Case "LBLVISIBLE="
                ' LBLVISIBLE= takes pairs of "label|SI or NO". Hiding always applies. Showing
                ' LBLTIPENL additionally requires "USATIPO1=S" in Accesos_Varios.
                SCampos = Get_Campos(Parametros)
                For i = 1 To UBound(SCampos) - 1 Step 2
                    Lab = Label(SCampos(i))
                    If SCampos(i + 1) = "NO" Then
                        Lab.Visible = False
                    End If
                    If SCampos(i + 1) = "SI" Then
                        '16.06.2010
                        If Not (Lab.Nombre = "LBLTIPENL" And InStr(Accesos_Varios, "USATIPO1=S") = 0) Then
                            Lab.Visible = True
                        End If
                    End If
                Next

            Case "COND-MO-AL="
                SCampos = Get_Campos(Parametros)
                ' COND-MO-AL= runs field 1's actions while adding or modifying a record. Otherwise
                ' field 2's actions run, when present.
                If Es_Alta Or Es_Modi Then
                    SCamposI = Get_Partes(SCampos(1))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    If UBound(SCampos) > 1 Then
                        SCamposI = Get_Partes(SCampos(2))
                        For II = 1 To UBound(SCamposI)
                            Funcion_01 = Procesa_Funcion(SCamposI(II))
                        Next
                    End If
                End If

            Case "TXTVISIBLE="

                ' TXTVISIBLE= takes pairs of "textbox|SI or NO". A text box with the same USATIPO1
                ' gate as LBLVISIBLE applies to TIPENL.
                SCampos = Get_Campos(Parametros)

                For i = 1 To UBound(SCampos) - 1 Step 2


                    'Pasamos a un contro tipo texto
                    Txt = Texto(SCampos(i))

                    If SCampos(i + 1) = "NO" Then
                        ' A date box (Tip "F") may have a companion button named "C_" plus its
                        ' Nombre. That button is hidden and shown together with the box.
                        If Txt.Tip = "F" Then
                            If Existe_Boton("C_" & Txt.Nombre) Then
                                Boton("C_" & Txt.Nombre).Visible = False
                            End If
                        End If
                        Txt.Visible = False
                    End If

                    If SCampos(i + 1) = "SI" Then
                        If Txt.Tip = "F" Then
                            If Existe_Boton("C_" & Txt.Nombre) Then
                                Boton("C_" & Txt.Nombre).Visible = True
                            End If
                        End If
                        '16.06.2010
                        If Not (Txt.Nombre = "TIPENL" And InStr(Accesos_Varios, "USATIPO1=S") = 0) Then
                            Txt.Visible = True
                        End If
                    End If
                Next


            Case "CONDVALORO="
                'I/ 3

                'Traducimos los SCampos
                Parametros_P = Traduce_Campos(Parametros, False)

                'Calculo de los SCampos
                SCampos = Get_Campos(Parametros_P)

                ' CONDVALORO= has the same form as CONDVALORS=, but it starts False and the first
                ' condition that holds sets True and stops the loop, so any single match runs the
                ' then list.
                Verifico_Funciones = False

                'Nuevo  introducido para permitir bifurcar hacia varios sitios dentro del fichero en el mismo IF
                SCamposI = Get_Partes(SCampos(1))

                '17/12/19

                For II = 1 To UBound(SCamposI)

                    ' As in CONDVALORS=, a condition with fewer than three fields aborts with ""
                    ' and warns only in development mode.
                    SCampos = Get_Campos(SCamposI(II))

                    '09.03.2022
                    If UBound(SCampos) < 3 Then
                        If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                            MsgBox("AVISO: Número de campos inválido en " & SCamposI(II), vbCritical + vbSystemModal)
                            If Ultimo_Txt <> "" Then
                                Texto(Ultimo_Txt).Focus()
                            End If
                            Procesa_Funcion_01 = ""
                            Exit Function
                        Else
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If
                    End If

                    '05/05/2022 : también política
                    If (InStr(SCampos(1), "FUN-", CompareMethod.Binary) > 0 Or InStr(SCampos(1), "BOT-", CompareMethod.Binary) > 0) And InStr(SCampos(1), "FUN-CARGATECLA", CompareMethod.Binary) = 0 Then
                        ' A left side containing FUN-CARGATECLA is not evaluated, so a key-loading
                        ' call inside a condition compares as text and never runs.
                        SCampos(1) = Procesa_Funcion(SCampos(1))
                    End If

                    If InStr(SCampos(3), "FUN-", CompareMethod.Binary) > 0 Or InStr(SCampos(3), "BOT-", CompareMethod.Binary) > 0 Then
                        SCampos(3) = Procesa_Funcion(SCampos(3))
                    End If

                    ' The same numeric-or-text choice applies as in CONDVALORS=, but with no
                    ' letter check. Only =, <, > and <> can produce a match, so a condition using
                    ' <= or >= never matches in either mode.
                    If (Comun_Publico.Nada(SCampos(1), True) And IsNumeric(SCampos(3))) Or (Comun_Publico.Nada(SCampos(3), True) And IsNumeric(SCampos(1))) Or (IsNumeric(SCampos(1)) And IsNumeric(SCampos(3)) = True) Then

                        Select Case SCampos(2)
                            Case "="
                                If Valor(Valor(SCampos(1))) = Valor(SCampos(3)) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                            Case "<"
                                If Valor(SCampos(1)) < Valor(SCampos(3)) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                            Case ">"
                                If Valor(SCampos(1)) > Valor(SCampos(3)) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                            Case "<>"
                                If Valor(SCampos(1)) <> Valor(SCampos(3)) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                        End Select
                    Else
                        Select Case SCampos(2)
                            Case "="
                                If SCampos(1) = SCampos(3) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                            Case "<"
                                If SCampos(1) < SCampos(3) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                            Case ">"
                                If SCampos(1) > SCampos(3) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                            Case "<>"
                                If SCampos(1) <> SCampos(3) Then
                                    Verifico_Funciones = True
                                    Exit For
                                End If
                        End Select
                    End If
                Next

                ' At least one condition held, so the then list in field 2 runs. Here Cancela_Bot
                ' does not stop the list.
                If Verifico_Funciones Then
                    SCampos = Get_Campos(Parametros)
                    If UBound(SCampos) < 2 Then
                        MsgBox("Error en la instrucción: " & Parametros, vbCritical + vbSystemModal)
                        If Ultimo_Txt <> "" Then
                            Texto(Ultimo_Txt).Focus()
                        End If
                        Exit Select
                    End If
                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    ' No condition held, so the else list in field 3 runs. Without it, an error
                    ' message is shown.
                    SCampos = Get_Campos(Parametros)
                    If UBound(SCampos) > 2 Then
                        SCamposI = Get_Partes(SCampos(3))
                        For II = 1 To UBound(SCamposI)
                            Funcion_01 = Procesa_Funcion(SCamposI(II))
                        Next
                    Else
                        MsgBox("Error en la instrucción: " & Parametros, vbCritical + vbSystemModal)
                        If Ultimo_Txt <> "" Then
                            Texto(Ultimo_Txt).Focus()
                        End If
                    End If
                End If

            Case "COND-EDITA="
                ' COND-EDITA= has the form "grid|actions" and runs the actions only while that
                ' grid is the one being edited. It has no else list.
                SCampos = Get_Campos(Parametros)
                'Editando
                If Editando_NumGrid = Gi.Item(SCampos(1)) Then

                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Procesa_Funcion(SCamposI(II))
                    Next

                End If

            Case "COND-ENTXT="
                ' COND-ENTXT= has the form "textbox|editable-actions|read-only-actions". "!ULTENF"
                ' stands for the last entered box. A missing box returns "" with no action run.
                SCampos = Get_Campos(Parametros)

                'MIGRACION CONTA

                If SCampos(1) = "!ULTENF" Then SCampos(1) = Ultimo_Txt

                If Existe_Texto(SCampos(1)) Then

                    'Si no puede introducir texto salimos
                    If Texto(SCampos(1)).ReadOnly = False Then
                        SCamposI = Get_Partes(SCampos(2))
                        For II = 1 To UBound(SCamposI)
                            Funcion_01 = Procesa_Funcion(SCamposI(II))
                        Next
                    Else
                        SCamposI = Get_Partes(SCampos(3))
                        For II = 1 To UBound(SCamposI)
                            Funcion_01 = Procesa_Funcion(SCamposI(II))
                        Next
                    End If
                Else
                    Procesa_Funcion_01 = ""
                    Exit Function
                End If

            'libreria
            Case "BUSCAR-ART="

                '5.0/
                SCampos = Get_Campos(Parametros)

                'Pasamos a un contro tipo texto
                Txt = Texto(SCampos(1))
                ' BUSCAR-ART= has the form "code-box|description-box|…|…|…|extra". NomTxt and CodP
                ' keep the two box names. The field read into DatoText is optional.
                NomTxt = SCampos(1)
                CodP = SCampos(2)

                If UBound(SCampos) >= 6 Then
                    DatoText = SCampos(6)
                Else
                    DatoText = ""
                End If

                ' The typed code is upper-cased in place before any check below, so every prefix
                ' test sees upper case.
                If Txt.Text <> UCase(Txt.Text) Then Txt.Text = UCase(Txt.Text)

                '06.02.2023: Si empieza por + o - y hay algún campo llamado CAN : no se busca artículo se pone esta cantidad y se sigue, salvo que estemos en catálogo o punteo
                If (Mid(Txt.Text, 1, 1) = "+" Or (Mid(Txt.Text, 1, 1) = "-" And Par("CODGUION") <> "S")) AndAlso (Existe_Texto("WCAN") And InStr("M-CRP,M-CPP,M-CAP,M-CFP", Pantalla, CompareMethod.Binary) = 0) AndAlso (IsNumeric(Mid(Txt.Text, 2, Len(Txt.Text))) And Mid(Txt.Text, 1, 2) <> "++") AndAlso Valor(Replace(Txt.Text, ".", ",")) < 999 Then
                    ' The quantity shortcut applies when the entry starts with "+" (or with "-"
                    ' unless CODGUION is "S"), a WCAN box exists, the screen is not one of the
                    ' four listed, the rest is numeric, it does not start with "++", and the value
                    ' is under 999. The value then goes to WCAN and the box is cleared without any
                    ' lookup. For example, "+12" sets WCAN to 12.
                    Ha_Enfocado_Txt_En_Txt_Acd = True
                    Texto("WCAN").Text = Valor(Replace(Txt.Text, ".", ","))
                    Txt.Text = ""
                    Txt.Focus()
                    Procesa_Funcion_01 = ""
                    Exit Function
                End If

                'Promocion
                If Mid(Txt.Text, 1, 8) = "11111001" Then
                    ' An entry starting with this fixed eight-character prefix carries a quantity
                    ' in characters 9-12. That quantity is written to WCAN as a positive value and
                    ' the lookup is skipped.
                    If Existe_Texto("WCAN") Then
                        'Mete 8300,46 por ejemplo
                        If IsNumeric(Mid(Txt.Text, 9, 4)) Then
                            Ha_Enfocado_Txt_En_Txt_Acd = True
                            Texto("WCAN").Text = Valor(Mid(Txt.Text, 9, 4))
                            Txt.Text = ""
                            Txt.Focus()
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If
                    End If
                End If

                'Promocion 11111002
                If Mid(Txt.Text, 1, 8) = "11111002" Then
                    ' This second fixed prefix works the same way but writes the quantity as a
                    ' negative value.
                    If Existe_Texto("WCAN") Then
                        'Mete 8300,46 por ejemplo
                        If IsNumeric(Mid(Txt.Text, 9, 4)) Then
                            Ha_Enfocado_Txt_En_Txt_Acd = True
                            Texto("WCAN").Text = -Valor(Mid(Txt.Text, 9, 4))
                            Txt.Text = ""
                            Txt.Focus()
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If
                    End If
                End If

                '29.06.2021: Si está configurado socio01 no se buscan artículos con 5 dígitos
                If Len(Par("SOCIO01")) > 0 Then

                    ' When SOCIO01 is set, an entry that shares its leading characters is a member
                    ' card rather than an article. With a 5-character SOCIO01, characters 6-12 of
                    ' the entry go to the client box. Otherwise the prefix is 3 characters and
                    ' characters 4-8 are used.
                    If Len(Par("SOCIO01")) = 5 Then

                        'Si la cadena coincide en los cinco primeros caracteres es socio
                        If Mid(Txt.Text, 1, 5) = Mid(Par("SOCIO01"), 1, 5) And Existe_Texto("CLI" & Fic) Then
                            ' The code box is set to "-" and linked through Haz_Enlazas, the
                            ' description box shows the scanned text, and a Down key moves on to
                            ' the next field.
                            Texto("CLI" & Fic).Text = Mid(Txt.Text, 6, 7)
                            WCod = Txt.Text
                            Texto(NomTxt).Text = "-"
                            Haz_Enlazas(Texto(NomTxt), True, False)
                            Texto(CodP).Text = "TARJETA SOCIO : " & WCod
                            System.Windows.Forms.SendKeys.Send("{DOWN}")
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If

                    Else
                        'Si la cadena coincide en los tres primeros caracteres es socio
                        If Mid(Txt.Text, 1, 3) = Mid(Par("SOCIO01"), 1, 3) And Existe_Texto("CLI" & Fic) Then
                            Texto("CLI" & Fic).Text = Mid(Txt.Text, 4, 5)
                            WCod = Txt.Text
                            Texto(NomTxt).Text = "-"
                            Haz_Enlazas(Texto(NomTxt), True, False)
                            Texto(CodP).Text = "TARJETA SOCIO : " & WCod
                            System.Windows.Forms.SendKeys.Send("{DOWN}")
                            Procesa_Funcion_01 = ""
                            Exit Function
                        End If
                    End If

                End If

                'OJO 01.02.05 evitar que cuando pintamos pueda estar activada la asignación ace.
                Parametros_P = Traduce_Campos(Parametros, False)

                'CAMPOS VACIOS
                Pon_Barras(Parametros_P)
                ' Field references are expanded only after all the shortcuts above. Those
                ' shortcuts read the raw text box contents.
                SCampos = Get_Campos(Parametros_P)
                Quita_Barras_Campos(SCampos)
                ' WCod collects the code that Buscar_Art returns. Truncado is reused as a flag
                ' meaning "the code was rewritten", which forces the write-back near the end even
                ' when the code looks unchanged.
                WCod = ""
                Truncado = False

                '17.01.2020: Si es punteo y puede ser doble y el valor del cuadro tiene ya punto lo partimos
                '            y el código va en el campo LOT
                If Par("LOT") = "S" And Pantalla <> "M-ETX" Then  'Puede llevar artículo y lote

                    ' With lots enabled outside M-ETX and LOTPUNT not "N", a code containing a
                    ' period is split into article, lot and an optional third value.
                    If Par("LOTPUNT") <> "N" Then 'Separa en punto el valor
                        SCamposI = Get_Campos_Punto(SCampos(1))

                        If UBound(SCamposI) >= 2 Then 'Tiene que tener punto

                            ' The target name without "#" and "@" supplies the line suffix in
                            ' characters 4-6. For example, "CODDPC" gives "DPC", so the related
                            ' boxes are LOTDPC, CANDPC and PESDPC.
                            ValorA = Replace(Replace(NomTxt, "#", ""), "@", "")

                            ' The lot goes into the line's LOT box, and WLOT is marked "MAN" when
                            ' it exists.
                            If Existe_Texto("LOT" & Mid(ValorA, 4, 3)) Then
                                Texto("LOT" & Mid(ValorA, 4, 3)).Text = SCamposI(2)

                                If Existe_Texto("WLOT") Then Texto("WLOT").Text = "MAN"

                            End If

                            ' The third part is a quantity for two configured companies. For the
                            ' others it is a weight in thousandths, so "A100.L7.2500" puts 2.5
                            ' into the weight box.
                            If UBound(SCamposI) >= 3 Then
                                If Empresa("NORBEFEN") Or Empresa("DALLETRO") Then
                                    If Existe_Texto("CAN" & Mid(ValorA, 4, 3)) Then
                                        Texto("CAN" & Mid(ValorA, 4, 3)).Text = Valor(SCamposI(3))
                                    End If
                                Else
                                    If Existe_Texto("PES" & Mid(ValorA, 4, 3)) Then
                                        Texto("PES" & Mid(ValorA, 4, 3)).Text = Valor(SCamposI(3)) / 1000
                                    End If
                                End If
                            End If

                            ' When the quantity box is empty, the quantity comes from the lot's
                            ' stock in ARA. If the line weight equals the lot's PESARA and PESARA
                            ' is not zero, the whole stock is used. Otherwise the quantity is 1
                            ' when any stock exists and 0 when none does.
                            If Existe_Texto("CAN" & Mid(ValorA, 4, 3)) Then

                                If Nada(Texto("CAN" & Mid(ValorA, 4, 3)).Text, True) Then

                                    Sql = "SELECT ISNULL(ENTARA-SALARA,0), PESARA FROM ARA WHERE ARTARA = '" & Replace(SCamposI(1), "'", "''") & "' AND LOTARA = '" & Replace(SCamposI(2), "'", "''") & "'"


                                    Dim Ds As DataSet = Datos.Sel(Sql, "", "", False, False, "", "", False)
                                    If Ds.Tables(0).Rows.Count > 0 Then
                                        If Valor(TextoText("PES" & Mid(ValorA, 4, 3))) = Ds.Tables(0).Rows(0).Item("PESARA") And Ds.Tables(0).Rows(0).Item("PESARA") <> 0 Then
                                            Numero = Ds.Tables(0).Rows(0).Item(0)
                                        Else
                                            If Ds.Tables(0).Rows(0).Item(0) <> 0 Then
                                                Numero = 1
                                            Else
                                                Numero = 0
                                            End If
                                        End If
                                    Else
                                        Numero = 0
                                    End If

                                    Texto("CAN" & Mid(ValorA, 4, 3)).Text = Numero

                                    'Liberamos el recordset
                                    Ds.Clear()
                                    Ds = Nothing

                                End If

                            End If

                            ' The lookup then continues with only the article part of the code.
                            SCampos(1) = SCamposI(1)
                            Truncado = True

                        End If
                    End If
                End If

                'DIGITO CONTROL DEL EAN13
                If Version7.Es_Ean13(SCampos(1)) Then
                    WDesc = ""

                    ' A 12-digit EAN is left-padded with "0" to 13 digits before it is decoded.
                    If Len(SCampos(1)) = 12 Then SCampos(1) = "0" & SCampos(1)

                    ' After this call the code reads Art_Resultante, WDesc (used as lot), Numero
                    ' (used as weight) and Truncado as set by it.
                    Version7.Articulo_Ean13_Campos(SCampos(1), Art_Resultante, WDesc, Numero, Truncado)

                    '24.02.2021

                    If Truncado Then

                        ValorA = Replace(Replace(NomTxt, "#", ""), "@", "")

                        If Existe_Texto("LOT" & Mid(ValorA, 4, 3)) And WDesc <> "" Then
                            Texto("LOT" & Mid(ValorA, 4, 3)).Text = WDesc

                            If Existe_Texto("WLOT") Then Texto("WLOT").Text = "MAN"

                        End If

                        ' Only a non-zero decoded weight overwrites the line weight box.
                        If Existe_Texto("PES" & Mid(ValorA, 4, 3)) And Numero <> 0 Then
                            Texto("PES" & Mid(ValorA, 4, 3)).Text = Numero
                        End If

                        ' When the barcode resolves to an article, that code goes into the line's
                        ' code box. On U-PED-PREF the box is cleared and the line is handled
                        ' through FUN-LINDPCFRUT instead.
                        If Art_Resultante <> "" Then

                            SCampos(1) = Art_Resultante

                            Texto("COD" & Mid(ValorA, 4, 3)).Text = SCampos(1)

                            If Pantalla = "U-PED-PREF" Then
                                No_Enfoque1 = True
                                Texto("COD" & Mid(ValorA, 4, 3)).Text = ""
                                Procesa_Funcion("(FUN-LINDPCFRUT=@DOCCPC|@TIPCPC|@NUMCPC)")
                            End If

                        Else
                            ' An unresolved code starting "28" sends focus to the code box. On
                            ' U-PED-PREF it also clears the box, runs FUN-LINDPCFRUT and returns
                            ' "".
                            If Mid(SCampos(1), 1, 2) = "28" Then
                                No_Enfoque1 = True
                                Texto("COD" & Mid(ValorA, 4, 3)).Focus()
                                If Pantalla = "U-PED-PREF" Then
                                    Texto("COD" & Mid(ValorA, 4, 3)).Text = ""
                                    Procesa_Funcion("(FUN-LINDPCFRUT=@DOCCPC|@TIPCPC|@NUMCPC)")
                                    Procesa_Funcion_01 = ""
                                    Exit Function
                                End If
                            End If
                        End If
                        Truncado = True

                    End If

                End If

                ' The supplier passed to Buscar_Art defaults to this fixed code. A PRO box for the
                ' file overrides it, and a PROVEEDOR box overrides both.
                CodProv = "99999"

                If Existe_Texto("PRO" & Fic) Then
                    CodProv = TextoText("PRO" & Fic)
                End If

                If Existe_Texto("PROVEEDOR") Then
                    CodProv = TextoText("PROVEEDOR")
                End If

                ' Buscar_Art returns the code to use. The code afterwards reads Numero as quantity
                ' or price, NumeroB as box weight and Art_Resultante as a result marker.
                WCod = Buscar_Art(SCampos(1), SCampos(2), SCampos(3), SCampos(4), SCampos(5), NomTxt, CodP, CodProv, Numero, NumeroB, Art_Resultante, DatoText)
                'Ojo SCampos(5) Lote


                '18.03.2020: Al buscar un articulo y el código en el ETXx es un lote, lo punteamos

                '11/01/2022 : Si está marcado el parámetro etiquetas de artículo en texto, no sólo para el de puntear, en la búsqueda
                '           del código de lote, introducimos en la cantidad la unidad.
                If Par("LOT") = "S" And Pantalla <> "M-ETX" And Par("ETIQARTETX") = "1" Then 'Devolución genérica etiquetas
                    ' With lots enabled outside M-ETX and ETIQARTETX "1", the line quantity
                    ' becomes 1 when no quantity was found, or the found number otherwise.
                    ValorA = Replace(Replace(NomTxt, "#", ""), "@", "")
                    'Introducimos en la cantidad 1 unidad
                    If Existe_Texto("CAN" & Mid(ValorA, 4, 3)) Then
                        If Numero = 0 Then
                            Texto("CAN" & Mid(ValorA, 4, 3)).Text = 1
                        Else
                            Texto("CAN" & Mid(ValorA, 4, 3)).Text = Numero
                        End If
                    End If
                End If


                '17.04.2008
                'I/ Introducimos el PRECIO DE CAJA
                If Numero <> 0 And Existe_Texto(Replace(NomTxt, "CODD", "CAJD")) Then
                    ' This step applies only to "CODD…" boxes, for example CODDAC → CAJDAC. When
                    ' the units-per-box value is 0 or 1, the found number goes to the box count.
                    ' The "CANTIDAD ES IMPORTE" marker instead puts it in the price and sets box
                    ' count and quantity to 1. With more units per box, the box count becomes 1.
                    If InStr(NomTxt, "CODD", CompareMethod.Binary) > 0 Then
                        If Valor(TextoText(Replace(NomTxt, "CODD", "UNICAJD"))) = 1 Or Valor(TextoText(Replace(NomTxt, "CODD", "UNICAJD"))) = 0 Then
                            If Art_Resultante = "CANTIDAD ES IMPORTE" Then
                                Texto(Replace(NomTxt, "CODD", "PRED")).Text = Numero
                                Texto(Replace(NomTxt, "CODD", "CAJD")).Text = 1
                                Texto(Replace(NomTxt, "CODD", "CAND")).Text = 1
                            Else
                                Texto(Replace(NomTxt, "CODD", "CAJD")).Text = Numero
                            End If
                        Else
                            Texto(Replace(NomTxt, "CODD", "CAJD")).Text = 1
                        End If
                    End If
                End If

                'II/ Introducimos el PESO DECAJA
                If NumeroB <> 0 And Existe_Texto(Replace(NomTxt, "CODD", "PESD")) Then
                    ' A non-zero box weight goes into the matching PESD box of a "CODD…" line.
                    If InStr(NomTxt, "CODD", CompareMethod.Binary) > 0 Then
                        Texto(Replace(NomTxt, "CODD", "PESD")).Text = NumeroB
                    End If
                End If

                'Asignamos dependiendo del tipo de dato buscado
                If Art_Resultante = "BUSCAR EANART" Then

                    ' The "BUSCAR EANART" marker opens the article screen modally, pre-filled to
                    ' look up the scanned code in EANART. The typed box is cleared first, and
                    ' No_Enfoque stops focus jumping elsewhere on return.
                    Txt.Text = ""
                    Art_Resultante = ""

                    '19/02/2018 Si ya existe una ventana abierta el enfoque no conmuta a esta última (enfoque en la ventana activa).
                    Procesa_Funcion("(FUN-ABRE-PANTA=M-ART|(FUN-PREP-ENVIO=!PANTALLA|M-ART|0|" & Txt.Nombre & "|" & "CODART" & ")(BOT-HER-BUS)(FUN-ASIGNACION=EANART|" & WCod & ")(BOT-HER-ACE)|SI|MODAL)")

                    'Evitamos que al recuperar de la pantalla de N articulo se enfoque de forma indeseada a algun otro campo.
                    No_Enfoque = True

                    Procesa_Funcion_01 = ""
                    Exit Function

                End If


                ' A wildcard result with BUSCODART "S" is left in the box for the user to refine.
                ' Quantities and linking are skipped.
                If Comun_Publico.wilcard(WCod) And Par("BUSCODART") = "S" Then
                    Txt.Text = WCod
                    No_Enfoque = True
                    Procesa_Funcion_01 = ""
                    Exit Function
                End If

                'Si es objeto de línea automática sin precio y el par(LINAUT)="S" ponemos cantidad 1
                If Numero = 0 And TextoText("LINAUT") = "S" Then
                    ' An automatic line with no number found gets quantity 1.
                    Numero = 1
                End If

                If Numero <> 0 Then

                    'Si hay WCAN ponemos ese número
                    If Valor(TextoText("WCAN")) <> 0 Then
                        ' A non-zero WCAN multiplies the found number. For example, 6 with WCAN 2
                        ' gives 12.
                        Numero = Numero * Valor(TextoText("WCAN"))
                    End If

                    ' The quantity box is found by replacing "COD" with "CAN" in the box name, or
                    ' "ART" with "CAN" as a fallback.
                    If InStr(NomTxt, "COD", CompareMethod.Binary) > 0 And Existe_Texto(Replace(NomTxt, "COD", "CAN")) Then

                        '02.02.2021
                        If Mid(Pantalla, 1, 5) = "M-STO" Then
                            ' On M-STO screens, CANACTDAP is set to CA1DAP plus the found number.
                            Texto("CANACTDAP").Text = Valor(Texto("CA1DAP").Text) + Numero
                        End If

                        '30.04.2020
                        If Numero = 1 And Not Valor(TextoText(Replace(NomTxt, "COD", "CAN"))) = 0 Then

                        ElseIf Mid(Pantalla, 1, 9) = "U-PES-FAB" And Par("DF3PEND") = "S" Then
                            'No se pone la cantidad

                        ElseIf Art_Resultante = "CANTIDAD ES IMPORTE" Then

                        Else

                            'Introducimos la cantidad
                            Texto(Replace(NomTxt, "COD", "CAN")).Text = Numero
                        End If
                    Else
                        ' Each line gets its own quantity even when the article repeats on several
                        ' lines.
                        If InStr(NomTxt, "ART", CompareMethod.Binary) > 0 And Existe_Texto(Replace(NomTxt, "ART", "CAN")) Then
                            '15/02/2019 : Aunque sean duplicados, las líneas deben informarse cada una con su cantidad

                            'Introducimos la cantidad
                            Texto(Replace(NomTxt, "ART", "CAN")).Text = Numero
                        End If
                    End If
                End If

                ' An "ELIGE-PRM" result clears the box and lets Elige_Prm offer a choice for the
                ' typed code instead of filling the line.
                If WCod = "ELIGE-PRM" Then

                    Txt.Text = ""

                    Elige_Prm(SCampos(1), NomTxt)
                    No_Enfoque1 = True
                Else
                    ' The condition reads as (WCod not empty And WCod differs from the typed code)
                    ' Or Truncado. A rewritten code is therefore written back and linked through
                    ' Haz_Enlazas even when it matches.
                    If WCod <> "" And WCod <> SCampos(1) Or Truncado Then
                        Txt.Text = WCod
                        Haz_Enlazas(Txt, True, False)
                        '05/09/2016
                        If Art_Resultante = "CANTIDAD ES IMPORTE" Then
                            Texto(Replace(NomTxt, "CODD", "PRED")).Text = Numero
                        End If
                    End If
                End If

                ' After a labelled scan, focus moves to the field the screen expects next. That is
                ' quantity on U-PED-PES, box count or quantity on M-TPV, and weight when the line
                ' is by weight with no weight yet. Otherwise a Down key advances.
                If Par("ETIQARTETX") = "1" And Truncado Then
                    Select Case Pantalla
                        Case "U-PED-PES"
                            No_Enfoque1 = True
                            Texto("CANDPC").Focus()
                        Case "M-TPV"
                            No_Enfoque1 = True
                            If Texto("CAJDAC").Visible And Par("TPVAUT") <> "S" And TextoText("LINAUT") <> "S" Then
                                Texto("CAJDAC").Focus()
                                Exit Select
                            End If

                            Texto("CANDAC").Focus()
                        Case Else

                            '13.04.2012
                            If TextoText("KOUDAC") = "K" And Valor(TextoText("PESDAC")) = 0 Then
                                No_Enfoque1 = True
                                Texto("PESDAC").Focus()
                                Exit Select
                            End If

                            System.Windows.Forms.SendKeys.Send("{DOWN}")
                    End Select
                End If

            'MIGRACIÓN CONTA 30/11
            Case "COND-VIBOT="

                ' COND-VIBOT= has the form "button|visible-actions|hidden-actions". It works like
                ' COND-VITXT=, including selecting the button's tab before reading Visible.
                SCampos = Get_Campos(Parametros)

                'Migracion conta: Salvamos el contexto de Tab
                If Tabs > 0 Then
                    If Not Tab_Act() = Campos_Tab(Boton(SCampos(1)).Caption) - 1 And Not Campos_Tab(Boton(SCampos(1)).Caption) = 0 Then
                        Tab.SelectedIndex = Campos_Tab(Boton(SCampos(1)).Caption) - 1
                    End If
                End If

                If Boton(SCampos(1)).Visible Then

                    SCamposI = Get_Partes(SCampos(2))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                Else
                    SCamposI = Get_Partes(SCampos(3))
                    For II = 1 To UBound(SCamposI)
                        Funcion_01 = Procesa_Funcion(SCamposI(II))
                    Next
                End If

            Case "CCOLOR-BOT="

                ' CCOLOR-BOT= has the form "button|background|foreground". An unknown button ends
                ' the command silently. Unlike CCOLOR-TXT=, the colours are resolved without
                ' screen context.
                Parametros_P = Traduce_Campos(Parametros, False)
                SCampos = Get_Campos(Parametros_P)

                If Not Existe_Boton(SCampos(1)) Then Exit Select

                Boton(SCampos(1)).BackColor = MiColor(SCampos(2), "", "")
                Boton(SCampos(1)).ForeColor = MiColor(SCampos(3), "", "")

            Case Else

                ' The caller learns through this flag that the name belongs to another handler.
                ' The function then returns "".
                Funcion_Procesada = False
        End Select

        ' Releases the split arrays. It has no effect on the returned value.
        If SCampos IsNot Nothing Then SCampos = Nothing
        If SCamposI IsNot Nothing Then SCamposI = Nothing

        ' For branches that do not exit early, this is the last nested action's result, or "" when
        ' none ran.
        Procesa_Funcion_01 = Funcion_01
    End Function

End Class
