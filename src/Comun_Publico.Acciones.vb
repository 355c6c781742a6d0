''' <summary>
''' What the screens' action language shares between screens: the common rows and slots that
''' !D- !V- !N- !T- !M- read, loops over data, the scheduled-task state the screens' clocks show,
''' and small helpers the actions and document routines call.
''' </summary>
Partial Module Comun_Publico

    Public Const Verdadero As Boolean = True
    Public Const Falso As Boolean = False

#Region "Common data of the actions"
    ''' <summary>Row read by !D- (the current row of a data loop).</summary>
    Public Fila_Comun As DataRow
    ''' <summary>Row of the second kind of data loop, read by !D- when Fila_Comun lacks the column.</summary>
    Public Fila_Comu2 As DataRow
    ''' <summary>Row read by !V-.</summary>
    Public Fila_Var As DataRow
    ''' <summary>Slots !N-n (numbers) and !T-n (texts), n from 0 to 99.</summary>
    Public Num_Comun(99) As Double
    Public Txt_Comun(99) As String
    Public Ds_Comun As New DataSet
    Public Es_Comun As New DataSet
    ''' <summary>!D- gives numbers edited (mk_edit) instead of raw.</summary>
    Public Edita_Numeros_Ds_Comun As Boolean
    Public Procesando_Bucle As Boolean
    ''' <summary>Set by an action to skip the rest of the current row of a data loop.</summary>
    Public Glo_Salta_Fila_Bucle As Boolean
    Public Glo_Avisos As String = ""
    Public Ultimo_Aviso As String = ""
#End Region

#Region "Scheduled tasks as the screens' clocks show them"
    ''' <summary>Scheduled tasks (CFGTAR rows: NOMCFGTAR, CADCFGTAR ...).</summary>
    Public DsTAR As New DataSet
    Public Existen_Tareas As Boolean
    Public Existen_Tareas_PorSegundos As Boolean
    Public Tarea_Actual As String = ""
    Public Proxima_Tarea As String = ""
    Public Minutos_Faltan_Tarea As Double
    Public Num_Tareas As Integer
    Public Ultima_Tarea As String = ""
    Public Ultima_Fecha_Tarea As Date
    Public Ultima_Hora_Tarea As Double
    ''' <summary>Actions the start screen runs once, on its first clock tick.</summary>
    Public Glo_Primeras_Tareas As String = ""
    Public Glo_AccionesTemporizador As String = ""
    Public Glo_AccionesTempEnviar As String = ""
#End Region

    ''' <summary>Sum of column Columna over the rows of the first table of Ds that match Filtro, rounded to Decimales.</summary>
    Public Function Total_Ds(ByVal Ds As DataSet, ByVal Columna As String, Optional ByVal Filtro As String = "", Optional ByVal Decimales As Integer = 2) As Double
        Dim Total As Double = 0
        If Ds Is Nothing OrElse Ds.Tables.Count = 0 OrElse Ds.Tables(0).Columns.IndexOf(Columna) = -1 Then Return 0
        For Each Fila As DataRow In Ds.Tables(0).Select(Cadena(Filtro))
            Total = Total + Valor(Fila(Columna))
        Next
        Return Math.Round(Total, Decimales, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Token "!M-COLUMN": the column of the row the current loop over Ds_Comun is on.</summary>
    Public Function XML_Ds_Comun_Dato(ByVal Token As String) As String
        Dim Columna As String = Mid(Token, 4)
        If Fila_Comun Is Nothing OrElse Fila_Comun.Table.Columns.IndexOf(Columna) = -1 Then Return ""
        Return Cadena(Fila_Comun(Columna))
    End Function

    ''' <summary>Text with every "!D-COLUMN" replaced by that column of Fila.</summary>
    Public Function Traduce_Campos_Row(ByVal Texto As String, ByVal Fila As DataRow) As String
        Return System.Text.RegularExpressions.Regex.Replace(Texto, "!D-([A-Za-z0-9_ÑñÇç]+)",
            Function(M As System.Text.RegularExpressions.Match) As String
                If Fila Is Nothing OrElse Fila.Table.Columns.IndexOf(M.Groups(1).Value) = -1 Then Return M.Value
                Return Cadena(Fila(M.Groups(1).Value))
            End Function)
    End Function

    ''' <summary>Text with every "!P-NAME" replaced by the company parameter NAME.</summary>
    Public Function Traduce_Parametros(ByVal Texto As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(Cadena(Texto), "!P-([A-Za-z0-9_ÑñÇç]+)",
            Function(M As System.Text.RegularExpressions.Match) As String
                Return Cadena(Par(M.Groups(1).Value))
            End Function)
    End Function

    ''' <summary>
    ''' The symbols that stand for characters an action can't hold: #NL# a line break, #a# and #b#
    ''' the parentheses, #s# a quote. Decodifica turns symbols into characters, else the reverse.
    ''' </summary>
    Public Function Traduce_Simbolos(ByVal Texto As String, ByVal Decodifica As Boolean) As String
        Dim Simbolos() As String = {"#NL#", "#a#", "#b#", "#s#"}
        Dim Caracteres() As String = {vbCrLf, "(", ")", "'"}
        Texto = Cadena(Texto)
        For I As Integer = 0 To UBound(Simbolos)
            If Decodifica Then
                Texto = Replace(Texto, Simbolos(I), Caracteres(I))
            Else
                Texto = Replace(Texto, Caracteres(I), Simbolos(I))
            End If
        Next
        Return Texto
    End Function

    Public Function Ultimo_dia(ByVal Mes As Integer, ByVal Año As Integer) As Integer
        Return Date.DaysInMonth(Año, Mes)
    End Function

    ''' <summary>First order number tried for a new receivable/payable movement.</summary>
    Public Function Base_Ord() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Letter of the document kind in table codes: PRE budget R, PED order P, ALB delivery note A,
    ''' FAC invoice F (tickets TIC are delivery notes). A table code (CAC, DFP ...) gives its own.
    ''' </summary>
    Private Function Letra_Documento(ByVal Doc As String) As String
        Doc = UCase(Trim(Cadena(Doc)))
        Select Case Doc
            Case "PRE" : Return "R"
            Case "PED" : Return "P"
            Case "ALB", "TIC" : Return "A"
            Case "FAC" : Return "F"
        End Select
        If Len(Doc) >= 2 Then Return Mid(Doc, 2, 1)
        Return Doc
    End Function

    ''' <summary>Header table of document Doc: C + kind + C for customers (Eor "E") or P for suppliers.</summary>
    Public Function Set_Fic_Cab(ByVal Doc As String, ByVal Eor As String) As String
        Return "C" & Letra_Documento(Doc) & IIf(Eor = "E", "C", "P")
    End Function

    ''' <summary>Lines table of document Doc: D + kind + C for customers (Eor "E") or P for suppliers.</summary>
    Public Function Set_Fic_Det(ByVal Doc As String, ByVal Eor As String) As String
        Return "D" & Letra_Documento(Doc) & IIf(Eor = "E", "C", "P")
    End Function

End Module
