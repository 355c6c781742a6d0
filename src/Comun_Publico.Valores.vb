' Module Comun_Publico: value, text and date helpers used by every part of the program.
Partial Module Comun_Publico

    ''' <summary>True for Nothing, DBNull or blank text; with CeroEsNada also for a numeric 0.</summary>
    Public Function Nada(ByVal Dato As Object, Optional ByVal CeroEsNada As Boolean = False) As Boolean
        If Dato Is Nothing OrElse IsDBNull(Dato) Then Return True
        If Trim(CStr(Dato)) = "" Then Return True
        If CeroEsNada AndAlso IsNumeric(Dato) Then Return Valor(Dato) = 0
        Return False
    End Function

    ''' <summary>A value as text without the padding of CHAR columns; Nothing and DBNull give "".</summary>
    Public Function Cadena(ByVal Dato As Object) As String
        If Dato Is Nothing OrElse IsDBNull(Dato) Then Return ""
        Return RTrim(CStr(Dato))
    End Function

    ''' <summary>A value as text without the blanks and line breaks that end it (the padding of a
    ''' CHAR column, the line break of a line read whole); Nothing and DBNull give "".</summary>
    Public Function RCadena(ByVal Dato As Object) As String
        If Dato Is Nothing OrElse IsDBNull(Dato) Then Return ""
        Return CStr(Dato).TrimEnd(" "c, ControlChars.Cr, ControlChars.Lf)
    End Function

    ''' <summary>A value as a number: Nothing, DBNull, blank or non-numeric text give 0; text takes
    ''' the decimal comma or point.</summary>
    Public Function Valor(ByVal Dato As Object) As Double
        If Dato Is Nothing OrElse IsDBNull(Dato) Then Return 0
        If TypeOf Dato Is Boolean Then Return If(CBool(Dato), -1, 0)
        If Not TypeOf Dato Is String Then
            If IsNumeric(Dato) Then Return CDbl(Dato)
            Return 0
        End If
        Dim Texto As String = Trim(CStr(Dato))
        If Texto = "" Then Return 0
        If IsNumeric(Texto) Then Return CDbl(Texto)
        Return Val(Replace(Texto, ",", "."))
    End Function

    ''' <summary>A value as a number rounded to two decimals.</summary>
    Public Function Valor_00(ByVal Dato As Object) As Double
        Return Math.Round(Valor(Dato), 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>A value as SQL text: numbers with the decimal point, dates as dd/MM/yyyy HH:mm:ss,
    ''' text as it stands.</summary>
    Public Function Valor_Str(ByVal Dato As Object) As String
        If Dato Is Nothing OrElse IsDBNull(Dato) Then Return "0"
        If TypeOf Dato Is Date Then Return Format(CDate(Dato), "dd/MM/yyyy HH:mm:ss")
        If TypeOf Dato Is String Then
            If IsNumeric(Dato) Then Return Valor(Dato).ToString(Globalization.CultureInfo.InvariantCulture)
            Return CStr(Dato)
        End If
        Return Valor(Dato).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>True for an odd number.</summary>
    Public Function Impar(ByVal Numero As Object) As Boolean
        Return CLng(Valor(Numero)) Mod 2 <> 0
    End Function

    '--- Splitting: the parts stand from index 1; index 0 stays empty.
    Private Function Partir(ByVal Texto As Object, ByVal Separador As String) As String()
        Dim Trozos() As String = Split(RCadena(Texto), Separador)
        Dim Res(Trozos.Length) As String
        Res(0) = ""
        Array.Copy(Trozos, 0, Res, 1, Trozos.Length)
        Return Res
    End Function

    ''' <summary>The fields of a "|" list, from index 1. A field that opens with a parenthesised group,
    ''' such as an action (FUN-ASIGNACION=A|B) or a list of them, keeps the "|" inside its groups; a "("
    ''' in the middle of a field's text (the sub-select of a CONTXT, which its caller closes) protects
    ''' nothing.</summary>
    Public Function Get_Campos(ByVal Texto As Object) As String()
        Dim Tira As String = RCadena(Texto)
        Dim Cierre(Tira.Length) As Integer
        Dim Abiertos As New Stack(Of Integer)
        For i As Integer = 0 To Tira.Length - 1
            If Tira(i) = "("c Then
                Abiertos.Push(i)
            ElseIf Tira(i) = ")"c AndAlso Abiertos.Count > 0 Then
                Cierre(Abiertos.Pop()) = i
            End If
        Next
        Dim Campos As New List(Of String) From {""}
        Dim Inicio, Pos As Integer
        Dim En_Grupo As Boolean = True
        Do While Pos < Tira.Length
            If En_Grupo AndAlso Tira(Pos) = "("c AndAlso Cierre(Pos) > Pos Then
                Pos = Cierre(Pos) + 1
                Continue Do
            End If
            En_Grupo = False
            If Tira(Pos) = "|"c Then Campos.Add(Tira.Substring(Inicio, Pos - Inicio)) : Inicio = Pos + 1 : En_Grupo = True
            Pos += 1
        Loop
        Campos.Add(Tira.Substring(Inicio))
        Return Campos.ToArray()
    End Function

    ''' <summary>The fields of a "," list, from index 1.</summary>
    Public Function Get_Campos_Coma(ByVal Texto As Object) As String()
        Return Partir(Texto, ",")
    End Function

    ''' <summary>The fields of a tab-separated line, from index 1.</summary>
    Public Function Get_Campos_Tab(ByVal Texto As Object) As String()
        Return Partir(Texto, vbTab)
    End Function

    ''' <summary>The fields of a ";" list, from index 1.</summary>
    Public Function Get_Campos_PuntiComa(ByVal Texto As Object) As String()
        Return Partir(Texto, ";")
    End Function

    ''' <summary>The fields of a "." list, from index 1.</summary>
    Public Function Get_Campos_Punto(ByVal Texto As Object) As String()
        Return Partir(Texto, ".")
    End Function

    ''' <summary>The parts of an action list "(A)(B)(C)", from index 1, each without its outer
    ''' parentheses; inner parentheses stay. Text with no parentheses is one part.</summary>
    Public Function Get_Partes(ByVal Texto As Object) As String()
        Dim S As String = RCadena(Texto)
        Dim Partes As New List(Of String)
        Partes.Add("")
        Dim Nivel As Integer = 0
        Dim Inicio As Integer = 0
        For I As Integer = 0 To S.Length - 1
            If S(I) = "("c Then
                If Nivel = 0 Then Inicio = I + 1
                Nivel += 1
            ElseIf S(I) = ")"c AndAlso Nivel > 0 Then
                Nivel -= 1
                If Nivel = 0 Then Partes.Add(S.Substring(Inicio, I - Inicio))
            End If
        Next
        If Partes.Count = 1 AndAlso Trim(S) <> "" Then Partes.Add(S)
        Return Partes.ToArray()
    End Function

    ''' <summary>The text without one pair of outer parentheses.</summary>
    Public Function Quita_Parentesis(ByVal Texto As Object) As String
        Dim S As String = Trim(RCadena(Texto))
        If S.StartsWith("(") And S.EndsWith(")") And S.Length >= 2 Then Return S.Substring(1, S.Length - 2)
        Return S
    End Function

    ''' <summary>The text with its line breaks removed.</summary>
    Public Function Quita_Intros(ByVal Texto As Object) As String
        Return Replace(Replace(RCadena(Texto), vbCr, ""), vbLf, "")
    End Function

    ''' <summary>The text without line breaks, tabs and the field markers # and @.</summary>
    Public Function Quita_Especiales(ByVal Texto As Object) As String
        Dim S As String = Quita_Intros(Texto)
        For Each C As String In {vbTab, "#", "@"}
            S = Replace(S, C, "")
        Next
        Return S
    End Function

    '--- Dates and times
    ''' <summary>A date, or a date typed as text (d/m/yy, ddmmyy, ddmmyyyy; missing month or year
    ''' from today), as dd/MM/yyyy; text that is no date gives "".</summary>
    Public Function mk_fec(ByVal Fecha As Object) As String
        If Fecha Is Nothing OrElse IsDBNull(Fecha) Then Return ""
        If TypeOf Fecha Is Date Then Return Format(CDate(Fecha), "dd/MM/yyyy")
        Dim S As String = Trim(CStr(Fecha))
        If S = "" Then Return ""
        Dim D, M, A As String
        If IsNumeric(S) And (S.Length = 6 Or S.Length = 8) And InStr(S, ",") = 0 And InStr(S, ".") = 0 Then
            D = S.Substring(0, 2) : M = S.Substring(2, 2) : A = S.Substring(4)
        Else
            Dim P() As String = Split(Replace(Replace(Split(S, " ")(0), "-", "/"), ".", "/"), "/")
            D = P(0)
            M = If(P.Length > 1, P(1), CStr(Date.Today.Month))
            A = If(P.Length > 2, P(2), CStr(Date.Today.Year))
        End If
        If Not (IsNumeric(D) And IsNumeric(M) And IsNumeric(A)) Then Return ""
        Dim Ano As Integer = CInt(A)
        If Ano < 100 Then Ano += 2000
        If CInt(M) < 1 Or CInt(M) > 12 Or CInt(D) < 1 Or CInt(D) > Date.DaysInMonth(Ano, CInt(M)) Then Return ""
        Return Format(New Date(Ano, CInt(M), CInt(D)), "dd/MM/yyyy")
    End Function

    ''' <summary>The time now as hh.mm (a number: 9.05 is five past nine).</summary>
    Public Function Hora() As Double
        Return Math.Round(Date.Now.Hour + Date.Now.Minute / 100, 2)
    End Function

    ''' <summary>The time now as hh.mm (see Hora).</summary>
    Public Function MiHora() As Double
        Return Hora()
    End Function

    ''' <summary>A time given as hh.mm in hours and their decimal fraction (9.30 gives 9.5).</summary>
    Public Function Hora_Decimal(ByVal Horas As Object) As Double
        Dim H As Double = Valor(Horas)
        Dim Entera As Double = Math.Truncate(H)
        Return Entera + Math.Round((H - Entera) * 100) / 60
    End Function

    ''' <summary>The seconds of a time written hh.mmss (9.0530 is 9:05:30).</summary>
    Public Function Segundos(ByVal Tiempo As Object) As Double
        Dim T As Double = Valor(Tiempo)
        Dim Horas As Double = Math.Truncate(T)
        Dim Resto As Double = Math.Round((T - Horas) * 10000)
        Return Horas * 3600 + Math.Truncate(Resto / 100) * 60 + (Resto Mod 100)
    End Function

    ''' <summary>The name of a month (1 to 12) in Spanish.</summary>
    Public Function Nombre_Mes(ByVal Mes As Object) As String
        Dim Meses() As String = {"", "ENERO", "FEBRERO", "MARZO", "ABRIL", "MAYO", "JUNIO", "JULIO", "AGOSTO", "SEPTIEMBRE", "OCTUBRE", "NOVIEMBRE", "DICIEMBRE"}
        Dim N As Integer = CInt(Valor(Mes))
        If N < 1 Or N > 12 Then Return ""
        Return Meses(N)
    End Function

    ''' <summary>The letter of a weekday, L M X J V S D (Monday to Sunday).</summary>
    Public Function Dia_Semana_Letra(ByVal Fecha As Date) As String
        Return Mid("LMXJVSD", Weekday(Fecha, FirstDayOfWeek.Monday), 1)
    End Function

    '--- The mouse pointer
    ''' <summary>Shows the hourglass while a long job runs.</summary>
    Public Sub Rarena()
        Cursor.Current = Cursors.WaitCursor
    End Sub

    ''' <summary>Shows the normal pointer again.</summary>
    Public Sub Rnormal()
        Cursor.Current = Cursors.Default
    End Sub

    '--- Editing
    ''' <summary>A value edited with a VB6-style pattern (dd/mm/yyyy, yyyymmdd, 00000, 00.00 ...),
    ''' or, with an empty pattern and a length, as text cut or filled with spaces to that length.</summary>
    Public Function formato(ByVal Dato As Object, ByVal Patron As String, Optional ByVal Longitud As Integer = 0) As String
        If Patron = "" Then
            Dim S As String = RCadena(Dato)
            If Longitud > 0 Then S = Left(S & Space(Longitud), Longitud)
            Return S
        End If
        Dim P As String = LCase(Patron)
        If InStr(P, "d") > 0 Or InStr(P, "y") > 0 Or InStr(P, "a") > 0 Then
            Dim Fecha As String = mk_fec(Dato)
            If Fecha = "" Then Return ""
            P = Replace(Replace(P, "aaaa", "yyyy"), "mm", "MM")
            Return Format(CDate(Fecha), P)
        End If
        Return Format(Valor(Dato), Patron)
    End Function

    ''' <summary>The .NET pattern of a field format code: a digit is its number of decimals; N, A,
    ''' C and the other letters two decimals with thousands; K thousands without decimals; D a date.</summary>
    Public Function Formato_Numero(ByVal Codigo As String) As String
        Dim C As String = UCase(Trim(Codigo))
        If C = "D" Then Return "dd/MM/yyyy"
        If C = "K" Then Return "#,##0"
        If C <> "" AndAlso Char.IsDigit(C(0)) Then
            Dim Dec As Integer = CInt(C.Substring(0, 1))
            If Dec = 0 Then Return "#,##0"
            Return "#,##0." & New String("0"c, Dec)
        End If
        Return "#,##0.00"
    End Function

    ''' <summary>A number edited with its field format code (Formato_Numero); without Miles the
    ''' thousands separators are left out.</summary>
    Public Function mk_edit(ByVal Formato As String, ByVal Dato As Object, Optional ByVal Miles As Boolean = False) As String
        If UCase(Trim(Formato)) = "D" Then Return mk_fec(Dato)
        Dim Patron As String = Formato_Numero(Formato)
        If Not Miles Then Patron = Replace(Patron, "#,##", "")
        Return Format(Valor(Dato), Patron)
    End Function

    ''' <summary>An account code typed with a point or a comma ("43.12") filled with zeros at the point
    ''' up to Largo digits, the eight of an account by default: "43000012". One without a point comes
    ''' back as it was.</summary>
    Public Function Puntet(ByVal Cuenta As Object, Optional ByVal Largo As Integer = 8) As String
        Dim S As String = Replace(Trim(RCadena(Cuenta)), ",", ".")
        Dim P As Integer = InStr(S, ".")
        If P = 0 Then Return RCadena(Cuenta)
        Dim Ini As String = Left(S, P - 1)
        Dim Fin As String = Replace(Mid(S, P + 1), ".", "")
        Dim Ceros As Integer = Largo - Len(Ini) - Len(Fin)
        If Ceros < 0 Then Ceros = 0
        Return Ini & New String("0"c, Ceros) & Fin
    End Function

End Module
