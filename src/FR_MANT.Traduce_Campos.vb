Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Text
Imports System.Data.OleDb
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Microsoft.PointOfService
Imports System.Math
Imports System.Globalization.CultureInfo
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Public Function Traduce_Campos(Tira As String, Optional Cambia_Arrobas_Por_Dato_Comun As Boolean = False) As String
        Dim Campos As New System.Text.StringBuilder
        Dim Campo As New System.Text.StringBuilder
        Dim Ganc_Comun As New System.Text.StringBuilder
        Dim Campo_Grid As Boolean
        Dim Linea_Anterior As Boolean
        Dim Linea_Siguiente As Boolean
        Dim Campo_Value As String
        Dim I As Short
        Dim H As Short
        Dim LH As Short
        Dim Valor_Dev As String
        Dim Tx As MiTextbox
        Dim Si_DsComun As Boolean
        Dim Si_VarComun As Boolean
        Dim Si_NumComu As Boolean
        Dim Si_TxtComu As Boolean
        Dim Si_Contador_Acu As Boolean
        Dim Si_Par As Boolean
        Dim n As Integer
        ' Also used as an "already emitted" flag for the current ! token, so once one branch
        ' appends a value, every later block for that token is skipped.
        Dim Si_Cadena_TextFic As Boolean
        Dim Si_Dato_Especial As Boolean
        Dim Traduce_Dato As Boolean
        Dim Traduce_Var As Boolean
        Dim Nueva_Fila_Bucle As Boolean

        Dim Col As FormattableTextBoxColumn
        Dim Pos_Columna As Short

        ' Caracteres que delimitan el nombre de un campo:
        ' [ ] ! ¿ ? * / ( ) " \ ' ESPACIO ; , : - . + | % & @ # ^ €
        ' Las @ marcan el nombre de una caja de texto, que se sustituye por su contenido.
        ' Las ! marcan datos comunes, parametros, contadores o datos especiales;
        ' si no se encuentra el dato se devuelve sin cambiarlo.

        ' Para tener valores de los grids estan las opciones que
        ' empiezan por @ y finalizan con un guion:
        ' @L-  pondra el valor del campo grid de la actual linea
        ' @K-  pondra el valor del campo grid de la linea anterior
        ' @M-  pondra el valor del campo grid de la linea siguiente
        ' Formato: @L-NombreGrid-NombreColumna

        If InStr(Tira, "!") = 0 And InStr(Tira, "@") = 0 Then
            ' Without either marker there is nothing to expand, so the input is returned as it is
            ' without being scanned.
            Traduce_Campos = Tira
            Exit Function
        End If

        Campos.Clear()

        Si_Cadena_TextFic = False

        I = 0
        Do While I < Tira.Length
            I = I + 1
            Campo_Value = Mid(Tira, I, 1)
            ' Anything that is not @ goes to the ! handling, which also copies plain characters.
            If Not Campo_Value = "@" Then
                GoTo no_encontrado_campo
            End If

            ' Encontrado campo

            Campo.Clear()
            Ganc_Comun.Clear()
            Campo_Grid = False
            Linea_Anterior = False
            Linea_Siguiente = False

            ' For a grid prefix, the text between the prefix and the next '-' is taken as the grid
            ' name. For example, "@L-G1-COL1 " gives the grid name G1 and the column name COL1.
            If Mid(Tira, I, 3) = "@L-" Or Mid(Tira, I, 3) = "@K-" Or Mid(Tira, I, 3) = "@M-" Then
                If Mid(Tira, I, 3) = "@L-" Then
                    Campo_Grid = True
                End If
                If Mid(Tira, I, 3) = "@K-" Then
                    Linea_Anterior = True
                End If
                If Mid(Tira, I, 3) = "@M-" Then
                    Linea_Siguiente = True
                End If
                I = I + 3
                Do While I <= Len(Tira) And Mid(Tira, I, 1) <> "-"
                    Ganc_Comun.Append(Mid(Tira, I, 1))
                    I = I + 1
                Loop
            End If

            I = I + 1
            Do While I <= Len(Tira) And InStr("[]!¿?*/()" & Chr(34) & "\' ;,:-.+|%&@#^€", Mid(Tira, I, 1)) = 0 _
                     And Not (InStr(Tira, "PDF") > 0 And Mid(Tira, I, 1) = "_" And InStr(Tira, "_@") > 0)
                Campo.Append(Mid(Tira, I, 1))
                I = I + 1
            Loop

            ' When there is no grid name, the token names a textbox. It is resolved only if that
            ' textbox exists and the caller did not ask to convert @ references into common-data
            ' references.
            If Ganc_Comun.ToString = "" Then
                If Existe_Texto(Campo.ToString) And Not Cambia_Arrobas_Por_Dato_Comun Then
                    Tx = Texto(Campo.ToString)
                    ' Numeric textboxes are formatted in two ways. When the string holds UPDATE or
                    ' WHERE and is not a FUN-VALOR--SQL call, the text goes through Valor_Str for
                    ' SQL, as the debug message describes. Otherwise the edited numeric value is
                    ' used.
                    If Tx.Tip = "N" Then
                        If InStr(Tira, "FUN-VALOR--SQL") = 0 _
                        And (InStr(Tira, "UPDATE") > 0 Or InStr(Tira, "WHERE") > 0) Then
                            Campos.Append(Valor_Str(Tx.Text))
                            If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                                Depura("           *** Precaución: Cambiando valores , por . para Sql *** Porque hay un UPDATE o WHERE en la instrucción ***", False)
                            End If
                        Else
                            Valor_Dev = Valor(mk_edit(Tx.Formato, Tx.Text, False))
                            ' A value printed in exponent notation is reformatted with ten fixed
                            ' decimals. When the decimal separator is a comma, a zero fraction is
                            ' then stripped, so 1E+15 becomes "1000000000000000".
                            If InStr(Valor_Dev, "E") > 0 Then 'Notación cientifica
                                Valor_Dev = Format(Valor(mk_edit(Tx.Formato, Tx.Text, False)), "#########0.0000000000")
                                Valor_Dev = Replace(Valor_Dev, ",0000000000", "")
                            End If
                            Campos.Append(Valor_Dev)
                        End If
                    Else
                        ' The warning about the | character is shown only for an editable, enabled
                        ' textbox outside the listed configuration screens, and only while the
                        ' form is neither accepting nor searching. The text is still used after
                        ' the warning.
                        If Tx.Nombre <> "FMUDES" And
                           (InStr(Pantalla, "M-PAR") = 0 And
                            InStr(Pantalla, "U-ACCIONES") = 0 And
                            InStr(Pantalla, "M-CFGPRE") = 0 And
                            InStr(Pantalla, "U-CFG") = 0 And
                            InStr(Pantalla, "M-CFGTAR") = 0) And
                           InStr(Tx.Text, "|") > 0 And
                           UCase(Tx.Nombre) <> "CRYSTALFOR" And Not Aceptando And UCase(Tx.Nombre) <> "MENSAJE" And
                           Pantalla <> "TAC-TEC" AndAlso
                           (Tx.ReadOnly = False And Tx.Enabled = True And Not Buscando) Then
                            MsgBox("*** AVISO IMPORTANTE *** Ha usado el carácter | en el texto " & Tx.Nombre & vbCrLf & vbCrLf &
                                   "El carácter | es un carácter especial dentro de Meltavia y su uso debería evitarse para no alterar" & vbCrLf &
                                   "el normal funcionamiento de la aplicación." & vbCrLf & vbCrLf &
                                   "Sustitúyalo por otro carácter como el / por ejemplo.", MsgBoxStyle.Critical, "*** IMPORTANTE ***")
                        End If
                        ' On TAC-TEC trailing spaces are kept; on every other screen they are
                        ' trimmed.
                        If Pantalla = "TAC-TEC" Then
                            Valor_Dev = Tx.Text
                        Else
                            Valor_Dev = RTrim(Tx.Text)
                        End If
                        ' Opening and closing parentheses are counted in LH and H. If the counts
                        ' differ, both kinds are masked as #a# and #b#, so "f(x" becomes "f#a#x".
                        ' The masking is skipped when the whole string is "@ACCIONES" or the
                        ' screen is U-CFG.
                        If InStr(Valor_Dev, "(") > 0 Or InStr(Valor_Dev, ")") > 0 Then
                            LH = 0
                            H = 0
                            For n = 1 To Len(Valor_Dev)
                                If Mid(Valor_Dev, n, 1) = "(" Then
                                    LH = LH + 1
                                End If
                                If Mid(Valor_Dev, n, 1) = ")" Then
                                    H = H + 1
                                End If
                            Next
                            If LH <> H And Tira <> "@ACCIONES" _
                            And Pantalla <> "U-CFG" Then
                                Valor_Dev = Replace(Valor_Dev, "(", "#a#")
                                Valor_Dev = Replace(Valor_Dev, ")", "#b#")
                            End If
                        End If
                        ' Inside a single-quoted literal, the text's quotes are doubled.
                        If (Len(Campos.ToString) - Len(Replace(Campos.ToString, "'", ""))) Mod 2 = 1 Then Valor_Dev = Replace(Valor_Dev, "'", "''")
                        Campos.Append(Valor_Dev)
                    End If
                Else
                    ' This branch is reached when the textbox is missing or when the conversion
                    ' flag is set, even if the textbox exists. With the flag set, a name found in
                    ' the NOMTXT column of the first DsTAM table is rewritten as a "!D-"
                    ' reference; any other name keeps its "@" form.
                    If Cambia_Arrobas_Por_Dato_Comun Then
                        If UBound(DsTAM.Tables(0).Select("NOMTXT = '" & UCase(Campo.ToString) & "'")) <> -1 Then
                            Campos.Append("!D-" & Campo.ToString)
                        Else
                            Campos.Append("@" & Campo.ToString)
                        End If
                    Else
                        ' An unknown textbox keeps its "@name" text, so a later pass can still
                        ' resolve it.
                        Campos.Append("@" & Campo.ToString)
                    End If
                End If
            Else
                ' The grid name "___" refers to Lista. The named column of Lista's current row is
                ' read whether the prefix was L, K or M. String cells go through Cadena, and other
                ' values are appended as they are.
                If Ganc_Comun.ToString = "___" Then
                    If ListaDs.Tables.Count > 0 AndAlso Lista.CurrentRowIndex <> -1 Then
                        If Lista(Lista.CurrentCell.RowNumber, ListaDs.Tables(0).Columns.IndexOf(Campo.ToString)).GetType.ToString = "System.String" Then
                            Campos.Append(Cadena(Lista(Lista.CurrentCell.RowNumber, ListaDs.Tables(0).Columns.IndexOf(Campo.ToString))))
                        Else
                            Campos = Campos.Append(Lista(Lista.CurrentCell.RowNumber, ListaDs.Tables(0).Columns.IndexOf(Campo.ToString)))
                        End If
                    End If
                Else
                    ' For any other grid name, the column style is looked up by the column name
                    ' and its position is found. A cell is read only if the grid's dataset has a
                    ' table with rows, there is a current row and the column was found. Otherwise
                    ' nothing is appended for the token.
                    Col = Grid(Gi(Ganc_Comun.ToString)).TableStyles.Item(0).GridColumnStyles.Item(Campo.ToString)
                    Pos_Columna = Grid(Gi(Ganc_Comun.ToString)).TableStyles.Item(0).GridColumnStyles.IndexOf(Col)
                    If GridDs(Gi(Ganc_Comun.ToString)) IsNot Nothing AndAlso
                       GridDs(Gi(Ganc_Comun.ToString)).Tables.Count > 0 AndAlso
                       (Grid(Gi(Ganc_Comun.ToString)).CurrentRowIndex <> -1 And
                        Pos_Columna <> -1 And
                        GridDs(Gi(Ganc_Comun.ToString)).Tables(0).Rows.Count <> 0) Then
                        If Campo_Grid Then
                            Campos.Append(Cadena(Grid(Gi(Ganc_Comun.ToString))(Grid(Gi(Ganc_Comun.ToString)).CurrentCell.RowNumber, Pos_Columna)))
                        End If
                        ' The previous row is read only when the current row is not the first. On
                        ' row 0 the token produces nothing.
                        If Linea_Anterior Then
                            If Grid(Gi(Ganc_Comun.ToString)).CurrentCell.RowNumber - 1 >= 0 Then
                                Campos.Append(Cadena(Grid(Gi(Ganc_Comun.ToString))(Grid(Gi(Ganc_Comun.ToString)).CurrentCell.RowNumber - 1, Pos_Columna)))
                            End If
                        End If
                        If Linea_Siguiente Then
                            ' When the current row is the last one, the row before the last is
                            ' read instead. With 5 rows and the current row at 4, 5 > 4, so row 3
                            ' is used. With a single row, Count - 2 is -1 and nothing is appended.
                            If Grid(Gi(Ganc_Comun.ToString)).CurrentCell.RowNumber + 1 > GridDs(Gi(Ganc_Comun.ToString)).Tables(0).Rows.Count - 1 Then
                                If GridDs(Gi(Ganc_Comun.ToString)).Tables(0).Rows.Count - 2 >= 0 Then
                                    Campos.Append(Cadena(Grid(Gi(Ganc_Comun.ToString))(GridDs(Gi(Ganc_Comun.ToString)).Tables(0).Rows.Count - 2, Pos_Columna)))
                                End If
                            Else
                                Campos.Append(Cadena(Grid(Gi(Ganc_Comun.ToString))(Grid(Gi(Ganc_Comun.ToString)).CurrentCell.RowNumber + 1, Pos_Columna)))
                            End If
                        End If
                    End If
                End If
            End If

            If I <= Len(Tira) Then
                If Mid(Tira, I, 1) = "@" Or Mid(Tira, I, 1) = "!" Then
                    I = I - 1
                Else
                    Campos.Append(Mid(Tira, I, 1))
                End If
            End If

            ' Jumps past the ! handling so that a resolved @ token is not treated as a plain
            ' character.
            GoTo sigue
no_encontrado_campo:

            ' Si no era una arroba miramos ahora si era un ! y en ese caso vemos
            ' si es un dato comun, parametro, contador o dato especial. Si no lo
            ' es se devuelve tal cual.

            If Campo_Value = "!" Then
                ' All token flags are reset for each !. Traduce_Dato and Traduce_Var are not reset
                ' here, so each case that reads them sets them first.
                Campo.Clear()
                Si_DsComun = False
                Nueva_Fila_Bucle = False
                Si_VarComun = False
                Si_NumComu = False
                Si_TxtComu = False
                Si_Contador_Acu = False
                Si_Par = False
                Si_Cadena_TextFic = False
                Select Case Mid(Tira, I, 3)
                    Case "!N-"
                        Si_NumComu = True
                        I = I + 2
                        Campo.Clear()
                        Traduce_Dato = True
                        ' The 14 characters ending at the '-' just reached are compared with
                        ' "ASIGNACION=!N-". When they match, the reference is the target of an
                        ' assignment and is re-emitted with its prefix instead of its value.
                        If I >= 15 AndAlso Mid(Tira, I - 13, 14) = "ASIGNACION=!N-" Then
                            Traduce_Dato = False
                        End If
                    Case "!T-"
                        Si_TxtComu = True
                        I = I + 2
                        Campo.Clear()
                        Traduce_Dato = True
                        If I >= 15 AndAlso Mid(Tira, I - 13, 14) = "ASIGNACION=!T-" Then
                            Traduce_Dato = False
                        End If
                    Case "!P-"
                        Si_Par = True
                        I = I + 2
                        Campo.Clear()
                    ' Without a Fila_Comun row, Si_DsComun stays false. The name after "!D-" is
                    ' then collected and handed to the final fallback without its prefix.
                    Case "!D-"
                        I = I + 2
                        If Fila_Comun IsNot Nothing Then
                            Si_DsComun = True
                            Campo.Clear()
                            Traduce_Dato = True
                            If I >= 15 AndAlso Mid(Tira, I - 13, 14) = "ASIGNACION=!D-" Then
                                Traduce_Dato = False
                            End If
                        End If
                    Case "!M-"
                        I = I + 2
                        Nueva_Fila_Bucle = True
                        Campo.Clear()
                        Traduce_Dato = True
                    Case "!V-"
                        I = I + 2
                        If Fila_Var IsNot Nothing Then
                            Si_VarComun = True
                            Campo.Clear()
                            Traduce_Var = True
                            If I >= 15 AndAlso Mid(Tira, I - 13, 14) = "ASIGNACION=!V-" Then
                                Traduce_Var = False
                            End If
                        End If
                    Case "!C-"
                        Si_Contador_Acu = True
                        I = I + 2
                        Campo.Clear()
                    Case "!E-"
                        ' For !E- the name is read right here, and the loop below stops at the
                        ' first delimiter. The name is looked up in the 40 textboxes T01CES to
                        ' T40CES, and the text of the matching P textbox with the same number is
                        ' appended. If none matches, an empty string is appended.
                        I = I + 3
                        Campo.Clear()
                        Do While I <= Len(Tira) And InStr("[]!¿?*/()" & Chr(34) & "\' ;,:-.+|%&@#^€", Mid(Tira, I, 1)) = 0
                            Campo.Append(Mid(Tira, I, 1))
                            I = I + 1
                        Loop
                        Valor_Dev = ""
                        For n = 1 To 40
                            If TextoText("T" & Format(n, "00") & "CES") = Campo.ToString Then
                                Valor_Dev = TextoText("P" & Format(n, "00") & "CES")
                                Exit For
                            End If
                        Next
                        Campos.Append(Valor_Dev)
                        Si_Cadena_TextFic = True
                    Case Else
                        If Mid(Tira, I, 4) = "!FIC" Then
                            If Not Si_Cadena_TextFic Then
                                Si_Cadena_TextFic = True
                                I = I + 4
                                Campos.Append(Fic)
                            End If
                        Else
                            ' For an unrecognised !, the ! is kept at the start of the name. For
                            ' example, "!ULTENF" is collected whole and matched in the fallback.
                            Campo.Clear()
                            Campo.Append("!")
                        End If
                End Select
                If Not Si_Cadena_TextFic Then
                    I = I + 1
                    If Si_Par Then
                        ' Parameter names may contain '-'. A '-' ends the name only when it is
                        ' followed by @ or a digit, so "!P-IVA-GEN-5" reads IVA-GEN and leaves the
                        ' last '-' to be copied.
                        Do While I <= Len(Tira) And InStr(Replace("[]!¿?*/()" & Chr(34) & "\' ;,:-.+|%&@#^€", "-", ""), Mid(Tira, I, 1)) = 0
                            If Mid(Tira, I, 1) = "-" Then
                                If Mid(Tira, I + 1, 1) = "@" Or IsNumeric(Mid(Tira, I + 1, 1)) Then
                                    Exit Do
                                End If
                            End If
                            Campo.Append(Mid(Tira, I, 1))
                            I = I + 1
                        Loop
                    Else
                        If Mid(Tira, I, 1) = "[" And Si_DsComun Then
                            'Es campo dataset
                            I = I + 1
                            Do While I <= Len(Tira) And Mid(Tira, I, 1) <> ("]")
                                Campo.Append(Mid(Tira, I, 1))
                                I = I + 1
                            Loop
                            I = I + 1
                        Else
                            'Es campo normal
                            Do While I <= Len(Tira) And InStr("[]!¿?*/()" & Chr(34) & "\' ;,:-.+|%&@#^€", Mid(Tira, I, 1)) = 0 _
                               And Not ((Si_DsComun Or Si_VarComun Or Si_TxtComu) And Mid(Tira, I, 1) = "_" And (InStr(Tira, "_!D-") > 0 Or InStr(Tira, "_!T-") > 0))
                                Campo.Append(Mid(Tira, I, 1))
                                I = I + 1
                            Loop
                        End If
                        ' A name that contains FUN- is replaced by the result of Traduce_Funciones
                        ' before it is used as a lookup key.
                        If InStr(Campo.ToString, "FUN-") > 0 Then
                            Valor_Dev = Traduce_Funciones(Campo.ToString)
                            Campo.Clear()
                            Campo.Append(Valor_Dev)
                        End If
                    End If
                End If

                ' Two "!D-" names are handled before the column lookup. This holds even after
                ' ASIGNACION=.
                If Not Si_Cadena_TextFic And Si_DsComun Then
                    If Mid(Campo.ToString, 1, 3) = "ACU" Then
                        ' "!D-ACU3" takes the counter number 3 from the name, reads that counter
                        ' in "G" mode and pads the result to seven digits.
                        Campos.Append(formato(Contador_Acu(False, "", "G", CInt(Replace(Campo.ToString, "ACU", "")), "", "", "", "", "", "", ""), "0000000", 0))
                        Si_Cadena_TextFic = True
                    End If
                    If Mid(Campo.ToString, 1, 8) = "PREGUNTA" Then
                        ' For a "!D-PREGUNTA" name, the user is prompted, and the rest of the name
                        ' after PREGUNTA is offered as the default answer.
                        Campos.Append(InputBox("Introduzca dato", "Introduzca dato", Replace(Campo.ToString, "PREGUNTA", "")))
                        Si_Cadena_TextFic = True
                    End If
                End If

                ' The column is looked up first in Fila_Comun and then in Fila_Comu2. A column
                ' missing from both rows, or from Fila_Comun when there is no Fila_Comu2, brings
                ' up a warning and appends nothing.
                If Not Si_Cadena_TextFic And Si_DsComun Then
                    Si_Cadena_TextFic = True
                    If Traduce_Dato Then
                        If Fila_Comun Is Nothing Then
                            MsgBox("AVISO: No hay datos en Fila_Comun", MsgBoxStyle.Critical)
                        ElseIf Fila_Comun.Table.Columns.IndexOf(Campo.ToString) = -1 Then
                            If Fila_Comu2 IsNot Nothing Then
                                If Fila_Comu2.Table.Columns.IndexOf(Campo.ToString) = -1 Then
                                    MsgBox("AVISO: " & Campo.ToString & " no existe en los datos del bucle", MsgBoxStyle.Critical)
                                Else
                                    ' A DBNull cell is overwritten in the row itself: numeric
                                    ' columns get 0, string, date and boolean columns are left as
                                    ' they are, and other types get "". This changes the shared
                                    ' row for later readers.
                                    If Fila_Comu2.Item(Campo.ToString) Is System.DBNull.Value Then
                                        Select Case Fila_Comu2.Table.Columns.Item(Campo.ToString).DataType.ToString
                                            Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte", "System.Int64"
                                                Fila_Comu2.Item(Campo.ToString) = 0
                                            Case "System.String", "System.DateTime", "System.Boolean"
                                            Case Else
                                                Fila_Comu2.Item(Campo.ToString) = ""
                                        End Select
                                    End If
                                    ' When Edita_Numeros_Ds_Comun is set, numeric cells are
                                    ' formatted through mk_edit with format "1", and other cells
                                    ' are appended as they are. Int64 is not in this list, so its
                                    ' values are appended unformatted.
                                    If Edita_Numeros_Ds_Comun Then
                                        Select Case Fila_Comu2.Item(Campo.ToString).GetType.ToString
                                            Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte"
                                                Campos.Append(mk_edit("1", Fila_Comu2.Item(Campo.ToString), False))
                                            Case "System.String", "System.DateTime"
                                                Campos.Append(Fila_Comu2.Item(Campo.ToString))
                                            Case Else
                                                Campos.Append(Fila_Comu2.Item(Campo.ToString))
                                        End Select
                                    Else
                                        ' AVICAP line breaks are turned into "#NL#", so the value
                                        ' stays on one line inside the result.
                                        If Campo.ToString = "AVICAP" Then 'Insertamos campo avicap ya cambiado salto de linea a "#NL#"
                                            Campos.Append(Replace(Fila_Comu2.Item(Campo.ToString), vbCrLf, "#NL#"))
                                        Else
                                            Campos.Append(Fila_Comu2.Item(Campo.ToString))
                                        End If
                                    End If
                                End If
                            Else
                                ' A missing column is silently skipped only when Nada is true for
                                ' the name and the string is a FUN-DSCO-NCOLU call.
                                If Nada(Campo.ToString, False) And InStr(Tira, "FUN-DSCO-NCOLU") > 0 Then
                                Else
                                    MsgBox("AVISO: " & Campo.ToString & " no existe en los datos del bucle", MsgBoxStyle.Critical)
                                End If
                            End If
                        Else
                            If Fila_Comun.Item(Campo.ToString) Is System.DBNull.Value Then
                                Select Case Fila_Comun.Table.Columns.Item(Campo.ToString).DataType.ToString
                                    Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte", "System.Int64"
                                        Fila_Comun.Item(Campo.ToString) = 0
                                    Case "System.String", "System.DateTime", "System.Boolean"
                                    Case Else
                                        Fila_Comun.Item(Campo.ToString) = ""
                                End Select
                            End If
                            If Edita_Numeros_Ds_Comun Then
                                Select Case Fila_Comun.Item(Campo.ToString).GetType.ToString
                                    Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte"
                                        Campos.Append(mk_edit("1", Fila_Comun.Item(Campo.ToString), False))
                                    Case "System.String", "System.DateTime"
                                        Campos.Append(Fila_Comun.Item(Campo.ToString))
                                    Case Else
                                        Campos.Append(Fila_Comun.Item(Campo.ToString))
                                End Select
                            Else
                                If Campo.ToString = "AVICAP" Then 'Insertamos campo avicap ya cambiado salto de linea a "#NL#"
                                    Campos.Append(Replace(Fila_Comun.Item(Campo.ToString), vbCrLf, "#NL#"))
                                Else
                                    Campos.Append(Fila_Comun.Item(Campo.ToString))
                                End If
                            End If
                        End If
                    Else
                        ' For an assignment target, the reference is written back with its prefix.
                        Campos.Append("!D-" & Campo.ToString)
                    End If
                End If

                ' "!M-" tokens are resolved as a whole by XML_Ds_Comun_Dato, with the prefix put
                ' back on the name.
                If Not Si_Cadena_TextFic And Nueva_Fila_Bucle Then
                    Si_Cadena_TextFic = True
                    Campos.Append(XML_Ds_Comun_Dato("!M-" & Campo.ToString))
                End If

                ' Variable references are read only from Fila_Var. A missing column gives a
                ' warning and appends nothing.
                If Not Si_Cadena_TextFic And Si_VarComun Then
                    Si_Cadena_TextFic = True
                    If Traduce_Var Then
                        If Fila_Var Is Nothing Then
                            MsgBox("AVISO: No hay datos en Fila_Var", MsgBoxStyle.Critical)
                        ElseIf Fila_Var.Table.Columns.IndexOf(Campo.ToString) = -1 Then
                            MsgBox("AVISO: " & Campo.ToString & " no existe en los datos del bucle", MsgBoxStyle.Critical)
                        Else
                            ' The DBNull overwrite here lists fewer types than for the common
                            ' rows. Int64 and Boolean columns fall into the Case Else branch.
                            If Fila_Var.Item(Campo.ToString) Is System.DBNull.Value Then
                                Select Case Fila_Var.Table.Columns.Item(Campo.ToString).DataType.ToString
                                    Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte"
                                        Fila_Var.Item(Campo.ToString) = 0
                                    Case "System.String", "System.DateTime"
                                    Case Else
                                        Fila_Var.Item(Campo.ToString) = ""
                                End Select
                            End If
                            Campos.Append(Fila_Var.Item(Campo.ToString))
                        End If
                    Else
                        Campos.Append("!V-" & Campo.ToString)
                    End If
                End If

                If Not Si_Cadena_TextFic And Si_NumComu Then
                    Si_Cadena_TextFic = True
                    If Traduce_Dato Then
                        ' Val takes the leading number of the name, so "!N-12" reads common value
                        ' 12. A name with no leading digits reads index 0.
                        Campos.Append(Num_Comun(CInt(Val(Campo.ToString))))
                    Else
                        Campos.Append("!N-" & Campo.ToString)
                    End If
                End If
                If Not Si_Cadena_TextFic And Si_TxtComu Then
                    Si_Cadena_TextFic = True
                    If Traduce_Dato Then
                        ' Text common values get the same parenthesis masking as textbox text.
                        Valor_Dev = Txt_Comun(CInt(Val(Campo.ToString)))
                        If InStr(Valor_Dev, "(") > 0 Or InStr(Valor_Dev, ")") > 0 Then
                            LH = 0
                            H = 0
                            For n = 1 To Len(Valor_Dev)
                                If Mid(Valor_Dev, n, 1) = "(" Then
                                    LH = LH + 1
                                End If
                                If Mid(Valor_Dev, n, 1) = ")" Then
                                    H = H + 1
                                End If
                            Next
                            If LH <> H And Tira <> "@ACCIONES" _
                            And Pantalla <> "U-CFG" Then
                                Valor_Dev = Replace(Valor_Dev, "(", "#a#")
                                Valor_Dev = Replace(Valor_Dev, ")", "#b#")
                            End If
                        End If
                        Campos.Append(Valor_Dev)
                    Else
                        Campos.Append("!T-" & Campo.ToString)
                    End If
                End If

                ' Unlike the ACU form, this reads the counter through Cnn in "L" mode. CInt
                ' requires the name to be numeric.
                If Not Si_Cadena_TextFic And Si_Contador_Acu Then
                    Si_Cadena_TextFic = True
                    Campos.Append(Contador_Acu(False, Cnn, "L", CInt(Campo.ToString), "", "", "", "", "", "", ""))
                End If

                If Not Si_Cadena_TextFic And Si_Par Then
                    Si_Cadena_TextFic = True
                    Campos.Append(Par(Campo.ToString))
                End If

                ' The fallback handles bare ! names, and "!D-" names when there is no Fila_Comun
                ' row. If Si_Dato_Especial is true after the Dato_Especial call, its result is
                ' used; otherwise the collected text is appended unchanged.
                If Not Si_Cadena_TextFic Then
                    Si_Cadena_TextFic = True
                    If Campo.ToString = "!ULTENF" Then
                        Campos.Append(TextoText(Ultimo_Txt))
                    Else
                        Valor_Dev = Dato_Especial(Campo.ToString, Last_Texto_Tecleado, Ultimo_Txt, Si_Dato_Especial, Pantalla, Fi1Frm, Fi2Frm, TitFrm, IdPantalla)
                        If Si_Dato_Especial Then
                            Campos.Append(Valor_Dev)
                        Else
                            Campos.Append(Campo.ToString)
                        End If
                    End If
                End If

                ' This is the same end-of-token delimiter handling as for @ tokens, so adjacent
                ' tokens such as "!N-1!N-2" are each resolved.
                If I <= Len(Tira) Then
                    If Mid(Tira, I, 1) = "!" Or Mid(Tira, I, 1) = "@" Then
                        I = I - 1
                    Else
                        Campos.Append(Mid(Tira, I, 1))
                    End If
                End If
            Else
                ' A character that is neither @ nor ! is copied as it is.
                Campos.Append(Mid(Tira, I, 1))
            End If
sigue:
        Loop
        ' The builder holds the input with every resolved token replaced, in its original order.
        Traduce_Campos = Campos.ToString

    End Function

End Class
