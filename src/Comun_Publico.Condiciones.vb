''' <summary>
''' Search conditions typed in a field (> &lt; : * |) turned into SQL or report-filter conditions,
''' the checks of a field's value, and the codec of the Caption the screens keep per field.
''' </summary>
Partial Module Comun_Publico

#Region "Search conditions"
    ''' <summary>
    ''' Condition for Campo from what was typed in a field, as " AND (...)", or "" when Texto is
    ''' empty. Texto may be a value (equality), "a:b" (range, either end open), ">a", ">=a", "&lt;a",
    ''' "&lt;=a", "&lt;&gt;a", "=a", a pattern with * or ? (LIKE), or several of these separated by "|"
    ''' (any of them). Tipo is the field type: N number, F date, anything else text. Crystal only
    ''' says that Campo is a report field such as {CLI.CODCLI}; the condition reads the same.
    ''' </summary>
    Public Function Construct(ByVal Texto As String, ByVal Campo As String, Optional ByVal Tipo As String = "A", Optional ByVal Crystal As Boolean = False) As String
        Dim Cond As String = ""
        Dim Pos As Integer
        Dim Desde, Hasta As String

        Texto = Trim(Cadena(Texto))
        If Texto = "" Then Return ""

        If InStr(Texto, "|") > 0 Then
            For Each Parte As String In Split(Texto, "|")
                If Trim(Parte) <> "" Then
                    If Cond <> "" Then Cond = Cond & " OR "
                    Cond = Cond & Quita_and(Construct(Parte, Campo, Tipo, Crystal))
                End If
            Next
            If Cond = "" Then Return ""
            Return " AND (" & Cond & ")"
        End If

        Pos = InStr(Texto, ":")
        If Pos > 0 Then
            Desde = Trim(Mid(Texto, 1, Pos - 1))
            Hasta = Trim(Mid(Texto, Pos + 1))
            If Desde <> "" Then Cond = Campo & " >= " & Literal_Condicion(Desde, Tipo)
            If Hasta <> "" Then
                If Cond <> "" Then Cond = Cond & " AND "
                Cond = Cond & Campo & " <= " & Literal_Condicion(Hasta, Tipo)
            End If
            If Cond = "" Then Return ""
            Return " AND (" & Cond & ")"
        End If

        For Each Operador As String In New String() {">=", "<=", "<>", ">", "<", "="}
            If Mid(Texto, 1, Len(Operador)) = Operador Then
                Return " AND (" & Campo & " " & Operador & " " & Literal_Condicion(Trim(Mid(Texto, Len(Operador) + 1)), Tipo) & ")"
            End If
        Next

        If wilcard(Texto) Then
            Return " AND (" & Campo & " LIKE '" & Replace(Replace(Replace(Texto, "'", "''"), "*", "%"), "?", "_") & "')"
        End If

        Return " AND (" & Campo & " = " & Literal_Condicion(Texto, Tipo) & ")"
    End Function

    Private Function Literal_Condicion(ByVal Valor_Texto As String, ByVal Tipo As String) As String
        Select Case Tipo
            Case "N"
                Return Trim(Str(Valor(Valor_Texto)))
            Case "F"
                If IsDate(Valor_Texto) Then Return "'" & Format(CDate(Valor_Texto), "dd/MM/yyyy") & "'"
                Return "'" & Replace(Valor_Texto, "'", "''") & "'"
            Case Else
                Return "'" & Replace(Valor_Texto, "'", "''") & "'"
        End Select
    End Function

    ''' <summary>True when Texto holds a search pattern (* or ?).</summary>
    Public Function wilcard(ByVal Texto As Object) As Boolean
        Dim S As String = Cadena(Texto)
        Return InStr(S, "*") > 0 Or InStr(S, "?") > 0
    End Function

    ''' <summary>A list typed with commas, semicolons or spaces ("A,B C") as Construct's "A|B|C".</summary>
    Public Function Condicion_Pipes(ByVal Lista As String) As String
        Dim Partes() As String = Split(Replace(Replace(Replace(Trim(Cadena(Lista)), ";", "|"), ",", "|"), " ", "|"), "|")
        Dim Res As String = ""
        For Each Parte As String In Partes
            If Parte <> "" Then Res = Res & IIf(Res = "", "", "|") & Parte
        Next
        Return Res
    End Function

    ''' <summary>Condition without its leading "AND".</summary>
    Public Function Quita_and(ByVal Cond As String) As String
        Dim S As String = LTrim(Cadena(Cond))
        If UCase(Mid(S, 1, 4)) = "AND " Or UCase(S) = "AND" Then Return LTrim(Mid(S, 4))
        Return Cadena(Cond)
    End Function

    ''' <summary>Condition without its trailing "AND".</summary>
    Public Function Quita_and_final(ByVal Cond As String) As String
        Dim S As String = RTrim(Cadena(Cond))
        If UCase(Right(S, 4)) = " AND" Or UCase(S) = "AND" Then Return RTrim(Mid(S, 1, Len(S) - 3))
        Return Cadena(Cond)
    End Function

    ''' <summary>The first table named after FROM in a SELECT.</summary>
    Public Function Fic_Sel(ByVal Seleccion As String) As String
        Dim M As System.Text.RegularExpressions.Match
        M = System.Text.RegularExpressions.Regex.Match(Seleccion, "\bFROM\s+(\[?[A-Za-z0-9_.]+\]?)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not M.Success Then Return ""
        Return Replace(Replace(M.Groups(1).Value, "[", ""), "]", "")
    End Function

    Private Const Campo_Vacio As String = Chr(1)

    ''' <summary>Marks the empty fields of a "|" list so that splitting it keeps them.</summary>
    Public Sub Pon_Barras(ByRef Lista As String)
        If Lista Is Nothing Then Exit Sub
        Do While InStr(Lista, "||") > 0
            Lista = Replace(Lista, "||", "|" & Campo_Vacio & "|")
        Loop
        If Right(Lista, 1) = "|" Then Lista = Lista & Campo_Vacio
        If Left(Lista, 1) = "|" Then Lista = Campo_Vacio & Lista
    End Sub

    ''' <summary>Empties again the fields Pon_Barras marked.</summary>
    Public Sub Quita_Barras_Campos(ByRef Campos() As String)
        If Campos Is Nothing Then Exit Sub
        For I As Integer = 0 To UBound(Campos)
            If Campos(I) = Campo_Vacio Then Campos(I) = ""
        Next
    End Sub
#End Region

#Region "Checks of a field's value"
    ''' <summary>
    ''' Checks the value of a field of screen IdPantalla: a number in N fields, a date in F fields,
    ''' and not below Miv nor above Mav (numbers, dates or texts; they may name fields with @).
    ''' Msg gets the reason when the value is refused. Searches and empty fields always pass.
    ''' </summary>
    Public Function Valor_Ok(ByVal Txt As MiTextbox, ByRef Msg As String, ByVal IdPantalla As Short) As Boolean
        Dim Texto As String = Trim(Txt.Text)
        Dim Minimo As String = Txt.Miv
        Dim Maximo As String = Txt.Mav
        Msg = ""
        If Texto = "" Or wilcard(Texto) Then Return True
        If IdPantalla > 0 AndAlso IdPantalla <= UBound(Forms) AndAlso Forms(IdPantalla).Panta IsNot Nothing Then
            If InStr(Minimo, "@") > 0 Or InStr(Minimo, "!") > 0 Then Minimo = Forms(IdPantalla).Panta.Traduce_Campos(Minimo, False)
            If InStr(Maximo, "@") > 0 Or InStr(Maximo, "!") > 0 Then Maximo = Forms(IdPantalla).Panta.Traduce_Campos(Maximo, False)
        End If
        Select Case Txt.Tip
            Case "N"
                If Not IsNumeric(Texto) Then
                    Msg = Txt.Nombre & ": """ & Texto & """ no es un número"
                    Return False
                End If
                If Minimo <> "" AndAlso IsNumeric(Minimo) AndAlso Valor(Texto) < Valor(Minimo) Then
                    Msg = Txt.Nombre & ": el valor mínimo es " & Minimo
                    Return False
                End If
                If Maximo <> "" AndAlso IsNumeric(Maximo) AndAlso Valor(Texto) > Valor(Maximo) Then
                    Msg = Txt.Nombre & ": el valor máximo es " & Maximo
                    Return False
                End If
            Case "F"
                If Not IsDate(Texto) Then
                    Msg = Txt.Nombre & ": """ & Texto & """ no es una fecha"
                    Return False
                End If
                If Minimo <> "" AndAlso IsDate(Minimo) AndAlso CDate(Texto) < CDate(Minimo) Then
                    Msg = Txt.Nombre & ": la fecha mínima es " & Minimo
                    Return False
                End If
                If Maximo <> "" AndAlso IsDate(Maximo) AndAlso CDate(Texto) > CDate(Maximo) Then
                    Msg = Txt.Nombre & ": la fecha máxima es " & Maximo
                    Return False
                End If
            Case Else
                If Minimo <> "" AndAlso String.Compare(Texto, Minimo, StringComparison.OrdinalIgnoreCase) < 0 Then
                    Msg = Txt.Nombre & ": el valor mínimo es " & Minimo
                    Return False
                End If
                If Maximo <> "" AndAlso String.Compare(Texto, Maximo, StringComparison.OrdinalIgnoreCase) > 0 Then
                    Msg = Txt.Nombre & ": el valor máximo es " & Maximo
                    Return False
                End If
        End Select
        Return True
    End Function
#End Region

#Region "Caption of a field: tab|index|grid|modified"
    ''' <summary>
    ''' The Caption a screen keeps for each field, button and label: the tab page it is on (0 the
    ''' form itself, else 1-based), its index among the controls of that page, the grid it belongs
    ''' to and "1" once its value was modified (else "0").
    ''' </summary>
    Public Function Campos_Caption(ByVal Tab As Integer, ByVal Indice As Integer, ByVal Lis As String, ByVal Modificado As String) As String
        Return Tab & "|" & Indice & "|" & Lis & "|" & Modificado
    End Function

    Private Function Parte_Caption(ByVal Caption As String, ByVal Parte As Integer) As String
        Dim Partes() As String = Split(Cadena(Caption), "|")
        If UBound(Partes) <> 3 Then Return ""
        Return Partes(Parte)
    End Function

    Public Function Campos_Tab(ByVal Caption As String) As Short
        Return CShort(Val(Parte_Caption(Caption, 0)))
    End Function

    Public Function Campos_Ind(ByVal Caption As String) As Integer
        Dim Ind As String = Parte_Caption(Caption, 1)
        If Ind = "" Then Return -1
        Return CInt(Val(Ind))
    End Function

    Public Function Campos_Lis(ByVal Caption As String) As String
        Return Parte_Caption(Caption, 2)
    End Function

    Public Function Campos_Mod_Txt(ByVal Caption As String) As String
        Dim Modi As String = Parte_Caption(Caption, 3)
        If Modi = "" Then Return "0"
        Return Modi
    End Function

    Public Function Campos_Mod(ByVal Caption As String) As Boolean
        Return Campos_Mod_Txt(Caption) = "1"
    End Function

    ''' <summary>Caption with its modified mark set or cleared.</summary>
    Public Function Set_Campos_Mod(ByVal Caption As String, ByVal Modificado As Boolean, ByVal Nombre As String) As String
        Dim Partes() As String = Split(Cadena(Caption), "|")
        If UBound(Partes) <> 3 Then
            Depura("Campo " & Nombre & " sin posición en pantalla: " & Caption, False)
            Return Caption
        End If
        Return Campos_Caption(Val(Partes(0)), Val(Partes(1)), Partes(2), IIf(Modificado, "1", "0"))
    End Function
#End Region

End Module
