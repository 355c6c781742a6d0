Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Action-language handler 04: data. SQL written in the screen definitions, reading and writing
    ''' records, loops over rows, and the secondary lists (grids) and their lines. Same protocol as
    ''' Procesa_Funcion_01. Lists are named by their code (Gi), e.g. DAC.
    ''' </summary>
    Private Function Procesa_Funcion_04(ByVal LParametros_Llamada As String, ByVal Parametros As String, ByVal Funcion As String, ByRef Funcion_Procesada As Boolean) As String
        Funcion_Procesada = True
        Dim Funcion_04 As String = ""
        Dim SCampos() As String
        Dim Sentencia As String
        Dim Ds As DataSet
        Dim Ok As Boolean
        Dim G As Short
        Dim I As Integer

        Select Case Funcion
            Case "INSTRUCSQL="
                Sql(Sentencia_Accion(Parametros), Cnn, Ok)

            Case "INSTRUCSQX="
                ' statement|actions before|actions when it ran|actions when it failed.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(4)
                Procesa_Lista_Acciones(SCampos(2))
                Sql(Sentencia_Accion(Cadena(SCampos(1))), Cnn, Ok, Nada(SCampos(4), False))
                If Ok Then
                    Funcion_04 = Procesa_Lista_Acciones(SCampos(3))
                Else
                    Funcion_04 = Procesa_Lista_Acciones(SCampos(4))
                End If

            Case "SELECCIONA="
                ' The first column of the first row; the rows stay in the common data (!M-, and
                ' BUCLEDATOS=LISTA) for the actions that follow.
                Ds = Sel(Sentencia_Accion(Parametros), "", Cnn, False)
                If Ds.Tables.Count > 0 Then
                    Ds_Comun = Ds
                    If Ds.Tables(0).Rows.Count > 0 AndAlso Ds.Tables(0).Columns.Count > 0 Then Funcion_04 = Texto_Dato(Ds.Tables(0).Rows(0)(0))
                End If

            Case "ASIGNASELE="
                ' SELECT|field|field...: each field gets the column in its place of the first row.
                SCampos = Get_Campos(Parametros)
                Dim Destinos(UBound(SCampos) - 1) As String
                For I = 2 To UBound(SCampos)
                    Destinos(I - 1) = SCampos(I)
                Next
                Asigna_Seleccion(SCampos(1), Destinos)

            Case "ASIGNASELX="
                ' SELECT|fields with commas|actions before|actions after|actions when it failed.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(5)
                Procesa_Lista_Acciones(SCampos(3))
                If Asigna_Seleccion(Cadena(SCampos(1)), Get_Campos_Coma(SCampos(2))) Then
                    Funcion_04 = Procesa_Lista_Acciones(SCampos(4))
                Else
                    Funcion_04 = Procesa_Lista_Acciones(SCampos(5))
                End If

            Case "BUCLEDATOS=", "BUCLEDATO2="
                ' SELECT (or LISTA: the common data)|actions run for every row; the row is read
                ' with !D-COLUMN. The selection is translated here, the actions row by row.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Sentencia = Cadena(SCampos(1))
                If InStr(Sentencia, "FUN-") = 0 Then Sentencia = Traduce_Campos(Sentencia, False)
                If Funcion = "BUCLEDATOS=" Then
                    Procesa_Bucle(Sentencia, Cadena(SCampos(2)))
                Else
                    Procesa_Bucle2(Sentencia, Cadena(SCampos(2)))
                End If

            Case "GRABA-FILA="
                ' The row of the loop, as the actions left it, written to its table.
                Dim Fila As DataRow = IIf(Fila_Comun IsNot Nothing, Fila_Comun, Fila_Comu2)
                If Fila IsNot Nothing AndAlso Fila.Table.TableName <> "" Then
                    Graba(Fila.Table.TableName, Fila, "M", Cnn, Ok)
                    Funcion_04 = IIf(Ok, "SI", "NO")
                End If

            Case "LEER-REGIS="
                ' TABLE;KEY|COLUMN,COLUMN...|CONDITION;#FIELD|#FIELD...: the key and the columns
                ' of the first row that meets the condition go to the fields, in order.
                SCampos = Get_Campos_PuntiComa(Parametros)
                ReDim Preserve SCampos(3)
                Dim Lectura() As String = Get_Campos(SCampos(2))
                ReDim Preserve Lectura(3)
                Sentencia = "SELECT " & Cadena(Lectura(1)) & IIf(Nada(Lectura(2), False), "", "," & Cadena(Lectura(2))) & " FROM " & Trim(Cadena(SCampos(1)))
                If Not Nada(Lectura(3), False) Then Sentencia = Sentencia & " WHERE " & Cadena(Lectura(3))
                Asigna_Seleccion(Sentencia, Get_Campos(SCampos(3)))

            Case "COPIAR-ESC="
                ' ARTICLE1|ARTICLE2: the bill of materials of the first (DES) becomes the second's,
                ' in place of the one it had; returns the lines copied.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(2)
                Funcion_04 = CStr(Copia_Filas("DES", "ARTDES", Trim(Cadena(SCampos(1))), Trim(Cadena(SCampos(2))), "", ""))

            Case "COPIAR-TAR="
                ' CUSTOMER1|CUSTOMER2|ARTICLE: the first customer's prices (CLN), of that article or
                ' of all, become the second's, in place of those he had; returns the prices copied.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(3)
                Funcion_04 = CStr(Copia_Filas("CLN", "CLICLN", Valor(SCampos(1)), Valor(SCampos(2)), "ARTCLN", Trim(Cadena(SCampos(3)))))

            Case "GRAB-REGIS="
                Funcion_04 = Graba_Registro(Parametros)

            Case "CALCULAMAX="
                ' TABLE|COLUMN|CONDITION: the highest value of the column, 0 when there is none.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                Sentencia = "SELECT MAX(" & Trim(Cadena(SCampos(2))) & ") FROM " & Trim(Cadena(SCampos(1)))
                If Not Nada(SCampos(3), False) Then Sentencia = Sentencia & " WHERE " & Cadena(SCampos(3))
                Ds = Sel(Sentencia_Accion(Sentencia), "", Cnn, False)
                Funcion_04 = "0"
                If Ds.Tables.Count > 0 AndAlso Ds.Tables(0).Rows.Count > 0 Then Funcion_04 = CStr(Valor(Ds.Tables(0).Rows(0)(0)))

            Case "CALCMAXLIN="
                ' LIST|COLUMN: the highest value of the column among the list's lines.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Funcion_04 = "0"
                If Gi.Contains(Trim(SCampos(1))) Then
                    G = Gi.Item(Trim(SCampos(1)))
                    If GridDs(G) IsNot Nothing AndAlso GridDs(G).Tables.Count > 0 AndAlso GridDs(G).Tables(0).Columns.IndexOf(Trim(SCampos(2))) <> -1 Then
                        Dim Maximo As Double = 0
                        For Each Fila As DataRow In GridDs(G).Tables(0).Rows
                            If Fila.RowState <> DataRowState.Deleted Then Maximo = Math.Max(Maximo, Valor(Fila(Trim(SCampos(2)))))
                        Next
                        Funcion_04 = CStr(Maximo)
                    End If
                End If

            Case "PRIMER-LIN=", "ULTIMA-LIN=", "PROXIM-LIN=", "ANTERI-LIN=", "AÑADELINEA=", "BORRALINEA=", "GRABALINEA=", "ACTIVA-LIS=", "DESACT-LIS="
                G = Lista_Accion(Parametros)
                If G > 0 Then
                    Select Case Funcion
                        Case "PRIMER-LIN=" : MoveFirst_Detalle(G, True)
                        Case "ULTIMA-LIN=" : MoveLast_Detalle(G, True)
                        Case "PROXIM-LIN=" : MoveNext_Detalle(G, True)
                        Case "ANTERI-LIN=" : MovePrevious_Detalle(G, True)
                        Case "AÑADELINEA=" : Inserta_Linea(G)
                        Case "BORRALINEA=" : Bajas_Grid_Linea(Grid(G).Nombre, False)
                        Case "GRABALINEA="
                            ' The line being added or changed, saved when it is valid.
                            If (Grid_Insert(G) Or Grid_Modif(G)) AndAlso Linea_ok(G) Then Funcion_04 = IIf(Graba_Detalle(G, True, True), "SI", "NO")
                        Case "ACTIVA-LIS=" : Act_Des_Lis(G, True)
                        Case "DESACT-LIS=" : Act_Des_Lis(G, False)
                    End Select
                End If

            Case "SINUEVALIN=", "SIMODIFLIN="
                ' Actions for a new line, or for a change to an existing one, e.g. before a line is
                ' saved.
                If Nueva_Linea = (Funcion = "SINUEVALIN=") Then Funcion_04 = Procesa_Lista_Acciones(Parametros)

            Case "ACTU-LIS-C="
                ' LIST|CONDITION: the list read again with that condition.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Sentencia = Traduce_Campos(Cadena(SCampos(2)), False)
                If Trim(SCampos(1)) = "LISTA" Then
                    Aceptar("", Sentencia, "")
                Else
                    G = Lista_Accion(SCampos(1))
                    If G > 0 Then Actualiza_Grid(G, True, Sentencia, True)
                End If

            Case "ACTU-LISTX="
                ' LIST|CONDITION|(unused)|actions before|actions after|actions when it failed.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(6)
                G = Lista_Accion(SCampos(1))
                If G > 0 Then
                    Procesa_Lista_Acciones(SCampos(4))
                    Ok = True
                    Try
                        Actualiza_Grid(G, True, Traduce_Campos(Cadena(SCampos(2)), False), True)
                    Catch ex As Exception
                        Depura("ACTU-LISTX " & Grid(G).Nombre & ": " & ex.Message, False)
                        Ok = False
                    End Try
                    If Ok AndAlso GridDs(G) IsNot Nothing AndAlso GridDs(G).Tables.Count > 0 Then
                        Funcion_04 = Procesa_Lista_Acciones(SCampos(5))
                    Else
                        Funcion_04 = Procesa_Lista_Acciones(SCampos(6))
                    End If
                End If

            Case "LINDPCFRUT="
                ' DOC|TIP|NUM: the screen's list DPC shows that order's lines.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(3)
                G = Lista_Accion("DPC")
                If G > 0 Then
                    Actualiza_Grid(G, True, "DOCDPC = '" & Replace(Trim(Cadena(SCampos(1))), "'", "''") & "' AND TIPDPC = '" & Replace(Trim(Cadena(SCampos(2))), "'", "''") &
                                   "' AND CDCDPC = " & Valor_Update(SCampos(3)), True)
                End If

            Case "ACTULISTAS="
                Actualiza_Grids(True, True)

            Case "GRABAR-LIS="
                Graba_Grids("")

            Case Else
                Funcion_Procesada = False
        End Select

        Return Funcion_04
    End Function

    ''' <summary>
    ''' The rows of Tabla whose Columna is Origen copied with Columna Destino, in place of the rows
    ''' Destino had (only those whose column Filtro is Valor_Filtro, when given): a bill of
    ''' materials, a customer's prices. Returns the rows copied; a destination article or customer
    ''' that does not exist is told and nothing is copied.
    ''' </summary>
    Private Function Copia_Filas(ByVal Tabla As String, ByVal Columna As String, ByVal Origen As Object, ByVal Destino As Object, ByVal Filtro As String, ByVal Valor_Filtro As String) As Integer
        Dim Grabado As Boolean
        Dim Copiadas As Integer = 0
        Dim Condicion As String = Columna & " = @P0" & IIf(Filtro <> "" And Valor_Filtro <> "", " AND " & Filtro & " = @P1", "")
        If IIf(Tabla = "CLN", Not Datos.Existe_Cli(Destino), Not Datos.Existe_Art(Destino)) Then
            Aviso_Accion(IIf(Tabla = "CLN", "Cliente ", "Artículo ") & Cadena(Destino) & " no existe")
            Return 0
        End If
        Dim Filas As DataSet = Datos.Sel_Parametros("SELECT * FROM " & Tabla & " WHERE " & Condicion, Origen, Valor_Filtro)
        If Filas.Tables(0).Rows.Count = 0 Then Return 0
        Datos.Sql_Parametros("DELETE FROM " & Tabla & " WHERE " & Condicion, Destino, Valor_Filtro)
        For Each Fila As DataRow In Filas.Tables(0).Rows
            Fila(Columna) = Destino
            Graba(Tabla, Fila, "A", "", Grabado)
            If Grabado Then Copiadas += 1
        Next
        Return Copiadas
    End Function

    ''' <summary>A statement written in the actions, with its fields and functions put in.</summary>
    Private Function Sentencia_Accion(ByVal Sentencia As String) As String
        Sentencia = Traduce_Campos(Sentencia, False)
        If InStr(Sentencia, "FUN-") > 0 Then Sentencia = Quita_Parentesis(Traduce_Funciones(Sentencia))
        Return Sentencia
    End Function

    ''' <summary>A value read from the database as the actions write it: dates as dd/mm/yyyy.</summary>
    Private Function Texto_Dato(ByVal Dato As Object) As String
        If TypeOf Dato Is Date Then
            If CDate(Dato).TimeOfDay.Ticks = 0 Then Return Format(CDate(Dato), "dd/MM/yyyy")
            Return Format(CDate(Dato), "dd/MM/yyyy HH:mm:ss")
        End If
        Return Cadena(Dato)
    End Function

    ''' <summary>The number of the list named in the actions, or 0 (with a warning) when the screen
    ''' has no such list.</summary>
    Private Function Lista_Accion(ByVal Nombre As String) As Short
        Nombre = Trim(Traduce_Campos(Cadena(Nombre), False))
        If Gi.Contains(Nombre) Then Return CShort(Gi.Item(Nombre))
        Aviso_Accion("No existe la lista " & Nombre & " en " & Pantalla)
        Return 0
    End Function

    ''' <summary>
    ''' Runs the SELECT of an action and gives each destination (a field, or any target ASIGNACION
    ''' takes: !T-, !N-, !D- ...) the column in its place of the first row; with no row they are
    ''' cleared. Destinations start at index 1. False when the statement failed.
    ''' </summary>
    Private Function Asigna_Seleccion(ByVal Seleccion As String, ByVal Destinos() As String) As Boolean
        Dim Ds As DataSet = Sel(Sentencia_Accion(Seleccion), "", Cnn, False)
        If Ds.Tables.Count = 0 Then Return False
        Dim Fila As DataRow = Nothing
        If Ds.Tables(0).Rows.Count > 0 Then Fila = Ds.Tables(0).Rows(0)
        Ds_Comun = Ds
        For I As Integer = 1 To UBound(Destinos)
            Dim Destino As String = Trim(Cadena(Destinos(I)))
            If Destino = "" Then Continue For
            Dim Dato As String = ""
            If Fila IsNot Nothing AndAlso I - 1 < Ds.Tables(0).Columns.Count Then Dato = Texto_Dato(Fila(I - 1))
            Dim Nombre As String = Replace(Replace(Destino, "#", ""), "@", "")
            If Existe_Texto(Nombre) Then
                ' Straight into the field, so a value holding @, ! or | is kept as it is.
                Dim Txt As MiTextbox = Texto(Nombre)
                If Txt.Tip = "N" Then Dato = mk_edit(Txt.Formato, Dato, False)
                If Txt.Tip = "F" Then Dato = mk_fec(Dato)
                Txt.Text = Dato
            ElseIf Mid(Destino, 1, 3) = "!T-" Then
                Txt_Comun(CInt(Val(Mid(Destino, 4)))) = Dato
            ElseIf Mid(Destino, 1, 3) = "!N-" Then
                Num_Comun(CInt(Val(Mid(Destino, 4)))) = Valor(Dato)
            Else
                ' The other targets go through ASIGNACION, which would read ! and @ in the value
                ' as data to translate, so those two characters are left out.
                Procesa_Funcion("(FUN-ASIGNACION=" & Destino & "|" & Replace(Replace(Replace(Dato, "|", "[p]"), "!", ""), "@", "") & ")")
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' GRAB-REGIS=TABLE;COLUMN|COLUMN...;CONDITION;VALUE|VALUE...: the columns of the rows that meet
    ''' the condition get the values (#FIELD is a field of the screen, anything else is evaluated);
    ''' when no row meets it, a row with them is added. Returns SI when it wrote.
    ''' </summary>
    Private Function Graba_Registro(ByVal Parametros As String) As String
        Dim Partes() As String = Get_Campos_PuntiComa(Parametros)
        ReDim Preserve Partes(4)
        Dim Tabla As String = Trim(Cadena(Partes(1)))
        Dim Columnas() As String = Get_Campos(Partes(2))
        Dim Valores_Txt() As String = Get_Campos(Partes(4))
        Dim Condicion As String = Sentencia_Accion(Cadena(Partes(3)))
        Dim Valores As New List(Of Object)
        Dim Asignaciones As String = ""
        Dim Lista_Col As String = ""
        Dim Marcas As String = ""

        If Tabla = "" Or UBound(Columnas) < 1 Then Return "NO"
        For I As Integer = 1 To UBound(Columnas)
            Dim Dato As String = ""
            If I <= UBound(Valores_Txt) Then
                If Mid(Valores_Txt(I), 1, 1) = "#" Then
                    Dato = TextoText(Mid(Valores_Txt(I), 2))
                Else
                    Dato = Procesa_Funcion(Valores_Txt(I))
                End If
            End If
            If Asignaciones <> "" Then Asignaciones = Asignaciones & ", " : Lista_Col = Lista_Col & ", " : Marcas = Marcas & ", "
            Asignaciones = Asignaciones & Trim(Columnas(I)) & " = @P" & (I - 1)
            Lista_Col = Lista_Col & Trim(Columnas(I))
            Marcas = Marcas & "@P" & (I - 1)
            If IsNumeric(Dato) AndAlso InStr(Dato, "/") = 0 Then
                Valores.Add(Valor(Dato))
            Else
                Valores.Add(Dato)
            End If
        Next

        Dim Filas As Integer = 0
        If Condicion <> "" Then Filas = Datos.Sql_Parametros("UPDATE " & Tabla & " SET " & Asignaciones & " WHERE " & Condicion, Valores.ToArray())
        If Filas = 0 Then Filas = Datos.Sql_Parametros("INSERT INTO " & Tabla & " (" & Lista_Col & ") VALUES (" & Marcas & ")", Valores.ToArray())
        Return IIf(Filas > 0, "SI", "NO")
    End Function

End Class
