Imports Meltavia.Comun_Publico
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data
Imports System.Data.SqlClient
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports SigPlusNET
Imports System.ComponentModel
Imports Microsoft.Reporting.WinForms
Imports Newtonsoft.Json
Imports [Select].Pdf
Imports System.Net.Http



Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


#Region "Declaraciones"

#End Region 'Declaraciones

#Region "Rutinas"

    ''' <summary>
    ''' Rebuilds Campos as a single row taken from the on-screen text boxes. Only columns for which
    ''' Campos_Lis of the caption returns "" are filled. Because Clear runs first and the row is
    ''' added only after the loop, an exception partway through leaves Campos with no rows.
    ''' </summary>
    Private Sub Llena_Campos()
        Try
            Dim B As Short, ColTexto As MiTextbox, D As DataRow, Posicion As Short
            Campos.Clear()

            D = Campos.NewRow
            For B = 0 To D.Table.Columns.Count - 1

                If Campos_Lis(Campos.Columns(B).Caption) = "" Then

                    ColTexto = Texto(Campos.Columns(B).ColumnName)
                    ' Tip "N" stores Valor of the text. Tip "F" stores the text only when IsDate
                    ' accepts it; otherwise the new row's column is left unset. Every other type
                    ' is stored as text.
                    If ColTexto.Tip = "N" Then
                        D.Item(B) = Valor(ColTexto.Text)
                    ElseIf ColTexto.Tip = "F" Then
                        If IsDate(ColTexto.Text) Then
                            D.Item(B) = ColTexto.Text
                        End If
                    Else
                        ' MaxLength is checked only when positive. Example: MaxLength 10 and a
                        ' 14-character text keep the first 10 characters, and that cut text is
                        ' also written back to the text box before the warning.
                        If D.Table.Columns(B).MaxLength > 0 And Len(ColTexto.Text) > D.Table.Columns(B).MaxLength Then
                            ColTexto.Text = Mid(ColTexto.Text, 1, D.Table.Columns(B).MaxLength)
                            MsgBox("AVISO: El texto " & Chr(13) & ColTexto.Text & Chr(13) & " ha sido truncado por exceso de tamaño" + Chr(13) + "Texto de pantalla : " + D.Table.Columns(B).ColumnName, MsgBoxStyle.Critical)
                        End If
                        D.Item(B) = ColTexto.Text
                    End If

                    ' In modify mode with a list, the value is also copied into the list's current
                    ' row, in the column whose name matches ColTexto.Nombre. This runs before the
                    ' DBNull step below, so the list gets the value even when the row will not
                    ' carry it.
                    If Hay_Lista And Es_Modi Then
                        Posicion = ListaDs.Tables(0).Columns.IndexOf(ColTexto.Nombre)
                        If Posicion <> -1 Then
                            Lista.Item(Lista.CurrentCell.RowNumber, Posicion) = D.Item(B)
                        End If
                    End If

                    ' Leaves only modified or unique columns with values, so the row carries
                    ' changes plus keys. The flag comes from the same caption that Edita_linea
                    ' resets through Set_Campos_Mod.
                    If Not (Campos_Mod(Campos.Columns(B).Caption) Or Campos.Columns(B).Unique) Then
                        D.Item(B) = DBNull.Value
                    End If
                End If
            Next
            Campos.Rows.Add(D)
        Catch ex As Exception
            ' While Ejecutando_Tarea is True, errors are swallowed without a message.
            If Not Ejecutando_Tarea Then
                MsgBox("Sub Llena_Campos->" & ex.ToString)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Reloads grid Num_Grid from the database and rebinds it. It resets the line state, moves to
    ''' the first row and reattaches key handlers. The Aac and Acc actions run at the end even when
    ''' the Con flags skip the reload, but not after any early Return or Exit Sub.
    ''' </summary>
    Public Sub Actualiza_Grid(ByVal Num_Grid As Short, Optional ByVal Haz_Acciones As Boolean = True, Optional ByVal Cond_Forzado As String = "", Optional ByVal Actualiza_Manual As Boolean = True)
        Dim A As String
        Dim Select_Where As String, Columnas As String, Condi As String, Orden As String
        Dim Lista_Distinct As Boolean
        Dim Posicion As Short

        ' These early returns skip the actions and the Listas_Ordenadas update as well.
        If Borrando_Linea_Grid And Pantalla = "U-PES-FAB" Then Return
        If Preguntando_Passowrd_Boton Then Return

        Orden = ""
        Condi = ""
        Dim VacioString() As String = New String(0) {}

        ' While Procesando_AtaFrm, a grid with a pending modification or insertion is left alone,
        ' because a reload would clear its line and both flags.
        If Procesando_AtaFrm And (Grid_Modif(Num_Grid) Or Grid_Insert(Num_Grid)) Then
            Return
        End If

        Select_Where = Grid(Num_Grid).Fse
        If InStr(Select_Where, "!") > 0 Or InStr(Select_Where, "@") > 0 Then
            Select_Where = Traduce_Campos(Select_Where, False)
        End If

        If Select_Where <> "" Then

            ' "XXX" gets past the non-empty test above and then becomes "". An empty Select_Where
            ' makes the test further down send the query through Datos.Sel.
            If Select_Where = "XXX" Then Select_Where = ""

            ' A Con with "NO ACTUALIZA", but not "NO ACTUALIZA INICIO", blocks the reload unless
            ' Actualiza_Manual is set and either Con holds "|" or a forced condition is given.
            ' Example: Con "NO ACTUALIZA" with Cond_Forzado "" is skipped; with Cond_Forzado "X=1"
            ' and Actualiza_Manual True it reloads.
            If Not (InStr(Grid(Num_Grid).Con, "NO ACTUALIZA") > 0 And InStr(Grid(Num_Grid).Con, "NO ACTUALIZA INICIO") = 0) OrElse (Actualiza_Manual AndAlso Not (InStr(Grid(Num_Grid).Con, "|") = 0 And Cond_Forzado = "")) Then

                ' "NO ACTUALIZA INICIO" skips only the first load, and only when no condition is
                ' forced.
                If Not (InStr(Grid(Num_Grid).Con, "NO ACTUALIZA INICIO") > 0 And Cond_Forzado = "") OrElse Not Primera_Carga Then

                    ' A Con of exactly "ACTUALIZA SOLO INICIO" leaves after the first load,
                    ' skipping the actions too.
                    If Grid(Num_Grid).Con = "ACTUALIZA SOLO INICIO" And Not Primera_Carga Then Exit Sub

                    Desactiva_TextChange = True
                    Vacia_linea(Num_Grid)
                    Desactiva_TextChange = False
                    Grid_Modif(Num_Grid) = False
                    Grid_Insert(Num_Grid) = False
                    Modificando_Linea = False

                    If Not Grid(Num_Grid).Enabled Then
                        Grid(Num_Grid).Enabled = True
                    End If

                    ' A forced condition replaces the one Condicion_Grid would build. InStr's
                    ' position is used as a Boolean, so any match runs Procesa_Funciones_Internas.
                    If Cond_Forzado <> "" Then
                        If InStr(Cond_Forzado, "FUN-") Then
                            Cond_Forzado = Procesa_Funciones_Internas(Cond_Forzado)
                        End If
                        Condi = Cond_Forzado
                    Else
                        Desactiva_TextChange = True
                        Condicion_Grid(Num_Grid, False, Lista_Distinct, Condi, VacioString)  'llamada cuando abre
                        Desactiva_TextChange = False
                    End If

                    Dim Dataset_Ordenado As Boolean
                    Dataset_Ordenado = False

                    ' A condition containing '_' replaces the dataset with its Clone, which keeps
                    ' the schema but no rows, and skips the query. The grid then shows its columns
                    ' with no lines.
                    If InStr(Condi, "'_'") > 0 And Not GridDs(Num_Grid) Is Nothing Then
                        If GridDs(Num_Grid).Tables.Count <> 0 Then
                            GridDs(Num_Grid) = GridDs(Num_Grid).Clone
                            Dataset_Ordenado = True
                        End If
                    End If

                    Condi = Replace(Condi, "#SELLIS#", Grid(Num_Grid).Sel)

                    If Not Dataset_Ordenado Then
                        Columnas = Grid(Num_Grid).Sel
                        If InStr(Columnas, "!P-") > 0 Or InStr(Columnas, "@") > 0 Then
                            Columnas = Traduce_Campos(Columnas, False)
                        End If

                        ' Functions are translated before "#s#" becomes a quote, so quotes
                        ' produced here cannot be confused with ones inside function text.
                        If InStr(Condi, "FUN-") > 0 Then Condi = Traduce_Funciones(Condi)
                        Condi = Replace(Condi, "#s#", "'")

                        ' There are three query paths. Datos.Sel runs Condi plus Cor as a full
                        ' statement when Condi does not start with WHERE and either there is no
                        ' Select_Where or Condi is its own SELECT ... FROM without " IN (SELECT".
                        ' Otherwise Lee_Datos runs on the Bda connection when Bda is set, or on
                        ' Cnn.
                        If Mid(Condi, 1, 5) <> "WHERE" And (Select_Where = "" Or (InStr(Condi, "SELECT ") > 0 And InStr(Condi, " FROM ") > 0 And InStr(Condi, " IN (SELECT") = 0)) Then
                            'Todos los ds  'estoy en el B de Buscar
                            If Condi = "" Then
                                ' With no condition at all, Con itself, stripped by
                                ' Quita_Parentesis, becomes the statement.
                                Condi = Quita_Parentesis(Grid(Num_Grid).Con)
                            End If
                            If Not IsNothing(GridDs(Num_Grid)) Then
                                GridDs(Num_Grid).Dispose()
                                GridDs(Num_Grid) = Nothing
                            End If
                            GridDs(Num_Grid) = Datos.Sel(Condi + Grid(Num_Grid).Cor, "", "", False, False, "", "", False)
                        Else
                            If Grid(Num_Grid).Bda <> "" Then
                                If Not IsNothing(GridDs(Num_Grid)) Then
                                    GridDs(Num_Grid).Dispose()
                                    GridDs(Num_Grid) = Nothing
                                End If
                                Depura("ACTUALIZA GRID:" & Grid(Num_Grid).Nombre, False)
                                ' On U-BALPCEPE the GEN grid is limited to CODART = '' unless the
                                ' condition already mentions CODART.
                                If Grid(Num_Grid).Nombre = "GEN" And Pantalla = "U-BALPCEPE" And InStr(Condi, "CODART") = 0 Then
                                    Condi = Condi & " AND CODART = '' "
                                End If
                                GridDs(Num_Grid) = Datos.Lee_Datos(Select_Where, Columnas, Condi, "", Grid(Num_Grid).Cor, Datos.Genera_Cnn(Grid(Num_Grid).Bda, ""), Fic_Logicos, "")
                            Else
                                ' Drops the leading "WHERE" word. Lee_Datos on this path receives
                                ' the bare condition.
                                If Mid(Condi, 1, 5) = "WHERE" Then Condi = Mid(Condi, 6, Len(Condi))
                                If Not IsNothing(GridDs(Num_Grid)) Then
                                    GridDs(Num_Grid).Dispose()
                                    GridDs(Num_Grid) = Nothing
                                End If
                                ' A SELECT in Select_Where becomes a derived table. Example:
                                ' "SELECT A FROM T" becomes "(SELECT A FROM T) X".
                                If Mid(Select_Where, 1, 6) = "SELECT" Then
                                    Select_Where = "(" & Select_Where & ") " & "X"
                                End If

                                Orden = Grid(Num_Grid).Cor
                                If InStr(Orden, "@") > 0 Then
                                    Orden = Traduce_Campos(Orden, False)
                                End If
                                Depura("ACTUALIZA GRID:" & Grid(Num_Grid).Nombre, False)
                                If Grid(Num_Grid).Nombre = "GEN" And Pantalla = "U-BALPCEPE" And InStr(Condi, "CODART") = 0 Then
                                    Condi = Condi & " AND CODART = '' "
                                End If
                                GridDs(Num_Grid) = Datos.Lee_Datos(Select_Where, Columnas, Condi, "", Orden, Cnn, Fic_Logicos, "")
                            End If
                        End If
                    End If

                    ' An empty result leaves without binding or actions, silently while Cargando.
                    If GridDs(Num_Grid).Tables.Count = 0 Then
                        If Cargando Then
                            Exit Sub
                        Else
                            MsgBox("Definición incorrecta de Datos. Lista " & Grid(Num_Grid).Nombre)
                            Exit Sub
                        End If
                    End If

                    ' The binding is cleared before the new dataset is attached. DataMember
                    ' "Table" must name GridDs's first table.
                    Grid(Num_Grid).SetDataBinding(Nothing, Nothing)
                    Grid(Num_Grid).DataSource = GridDs(Num_Grid)
                    Grid(Num_Grid).DataMember = "Table"

                    Grid_Modif(Num_Grid) = False
                    Grid_Insert(Num_Grid) = False
                    Modificando_Linea = False

                    ' Ultima_Row_Grid is -1 for an empty grid and 0 otherwise.
                    If GridDs(Num_Grid).Tables(0).Rows.Count = 0 Then
                        Ultima_Row_Grid(Num_Grid) = -1
                    Else
                        Ultima_Row_Grid(Num_Grid) = 0
                    End If

                    ' Outside a search, a non-empty grid moves to its first row and Edita_linea
                    ' loads that row into the text boxes. An empty visible grid reports "No hay
                    ' líneas" in Msg2.
                    If GridDs(Num_Grid).Tables(0).Rows.Count > 0 And Not Buscando Then
                        MoveFirst_Detalle(Num_Grid, False)                '<-ESTO ES EL COMPLEMENTO DE EDITA_TEXTO
                        Edita_linea(Num_Grid)
                    ElseIf GridDs(Num_Grid).Tables(0).Rows.Count = 0 And Not Buscando Then
                        If Grid(Num_Grid).Visible Then              '<-ESTO ES EL COMPLEMENTO DE EDITA_TEXTO
                            Msg2.Text = "### " & Grid(Num_Grid).Nombre & " ### No hay líneas"
                        End If
                    End If

                    ' The first table style is assumed to hold one FormattableTextBoxColumn per
                    ' dataset column, in the same order. Otherwise the CType below throws.
                    coll = Grid(Num_Grid).TableStyles(0)

                    For Posicion = 0 To GridDs(Num_Grid).Tables(0).Columns.Count - 1
                        If Comun_Publico.SqlServer Then
                            If GridDs(Num_Grid).Tables(0).Columns.Item(Posicion).ColumnName <> "PESHCLI" Then
                                ' Removing before adding keeps exactly one Grid_KeyDown handler
                                ' per column across repeated reloads. This runs only on SqlServer
                                ' and skips PESHCLI.
                                RemoveHandler CType(coll.GridColumnStyles(Posicion), FormattableTextBoxColumn).TextBox.KeyDown, AddressOf Grid_KeyDown
                                AddHandler CType(coll.GridColumnStyles(Posicion), FormattableTextBoxColumn).TextBox.KeyDown, AddressOf Grid_KeyDown
                            End If
                        End If
                    Next

                    If InStr(Pantalla, "WINC") > 0 Or InStr(Pantalla, "PDAT") > 0 Then
                        Grid(Num_Grid).TableStyles(0).RowHeadersVisible = False
                        Grid(Num_Grid).TableStyles(0).ColumnHeadersVisible = False
                        Grid(Num_Grid).CaptionVisible = False
                    End If

                End If
            End If
        End If

        If Haz_Acciones Then
            A = Grid(Num_Grid).Aac
            If A <> "" Then
                Procesa_Acciones(A)
            End If
            A = Grid(Num_Grid).Acc
            If A <> "" Then
                Procesa_Acciones(A)
            End If
        End If

        ' Removes this grid's name from the comma list. Example: "A,B,C," with grid B becomes
        ' ",A,B,C,", then ",A,C,", then "A,C,". A last name without a trailing comma is not
        ' matched.
        Listas_Ordenadas = Mid(Replace("," & Listas_Ordenadas, "," & Grid(Num_Grid).Nombre & ",", ","), 2)

        If Pantalla = "U-CINTA" Then
            Grid(Num_Grid).CurrentRowIndex = 9999 'Para que se ordene la cinta de oliva
        End If

    End Sub

    ''' <summary>
    ''' Binds grid Num_Grid to the shared Ds_Comun instead of querying. Unlike Actualiza_Grid, it
    ''' has no guards, no empty-grid message, and no SqlServer or PESHCLI filter on handlers. GridDs
    ''' and Ds_Comun become the same object, so the Dispose in a later Actualiza_Grid also disposes
    ''' Ds_Comun.
    ''' </summary>
    Private Sub Actualiza_Grid_Con_Ds_Comun(ByVal Num_Grid As Short, ByVal Haz_Acciones As Boolean)
        Dim A As String
        Dim Posicion As Short

        Vacia_linea(Num_Grid)

        Grid(Num_Grid).Enabled = True

        GridDs(Num_Grid) = Ds_Comun
        If GridDs(Num_Grid).Tables.Count = 0 Then
            MsgBox("Definición incorrecta de Datos. Lista " & Grid(Num_Grid).Nombre)
            Exit Sub
        End If

        Grid(Num_Grid).SetDataBinding(Nothing, Nothing)
        Grid(Num_Grid).DataSource = GridDs(Num_Grid)
        Grid(Num_Grid).DataMember = "Table"

        Grid_Modif(Num_Grid) = False
        Grid_Insert(Num_Grid) = False

        If GridDs(Num_Grid).Tables(0).Rows.Count = 0 Then
            Ultima_Row_Grid(Num_Grid) = -1
        Else
            Ultima_Row_Grid(Num_Grid) = 0
        End If

        If GridDs(Num_Grid).Tables(0).Rows.Count > 0 And Not Buscando Then
            MoveFirst_Detalle(Num_Grid, False)                 '<-ESTO ES EL COMPLEMENTO DE EDITA_TEXTO
            Edita_linea(Num_Grid)
        End If

        coll = Grid(Num_Grid).TableStyles(0)

        For Posicion = 0 To GridDs(Num_Grid).Tables(0).Columns.Count - 1
            RemoveHandler CType(coll.GridColumnStyles(Posicion), FormattableTextBoxColumn).TextBox.KeyDown, AddressOf Grid_KeyDown
            AddHandler CType(coll.GridColumnStyles(Posicion), FormattableTextBoxColumn).TextBox.KeyDown, AddressOf Grid_KeyDown
        Next

        If InStr(Pantalla, "WINC") > 0 Or InStr(Pantalla, "PDAT") > 0 Then
            Grid(Num_Grid).TableStyles(0).RowHeadersVisible = False
            Grid(Num_Grid).TableStyles(0).ColumnHeadersVisible = False
            Grid(Num_Grid).CaptionVisible = False
        End If

        If Haz_Acciones Then
            A = Grid(Num_Grid).Aac
            If A <> "" Then
                Procesa_Acciones(A)
            End If
            A = Grid(Num_Grid).Acc
            If A <> "" Then
                Procesa_Acciones(A)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Saves every grid with a pending modification. Grabando_Grids stops re-entry. A line that
    ''' fails Linea_ok or Graba_Detalle is cancelled with Wopcion rather than left pending. Grids
    ''' are numbered from 1.
    ''' </summary>
    Private Sub Graba_Grids(ByVal Wopcion As String)
        Dim A As Short

        If Grabando_Grids Then Exit Sub
        Grabando_Grids = True
        For A = 1 To Tot_Grids
            If Grid_Modif(A) Then
                If Linea_ok(A) Then
                    If Not Graba_Detalle(A, True, True) Then
                        Cancela_Detalle(A, Wopcion)
                    End If
                Else
                    Cancela_Detalle(A, Wopcion)
                End If
            End If
        Next
        Grabando_Grids = False

    End Sub

    Private Sub Actualiza_Grids(ByVal Haz_acciones As Boolean, ByVal ActualizaSiempre As Boolean)
        Dim A As Short

        For A = 1 To Tot_Grids
            ' On M-ART, the HVEN and HCOM grids are never reloaded here.
            If Not (Pantalla = "M-ART" And (Grid(A).Nombre = "HVEN" Or Grid(A).Nombre = "HCOM")) Then 'Evitar recursividad Lista en estructura 
                ' ActualizaSiempre is passed as Actualiza_Manual, and no forced condition is
                ' given.
                Actualiza_Grid(A, Haz_acciones, "", ActualizaSiempre)
            End If
        Next
    End Sub
    Private Sub Restaura_Grids()
        Dim A As Short
        For A = 1 To Tot_Grids
            ' Only insert flags are cleared; Grid_Modif is left as it is.
            Grid_Insert(A) = False
        Next
    End Sub

    ''' <summary>
    ''' Blanks the text box named after each column of Campos_Grid. A text box must exist for every
    ''' such column.
    ''' </summary>
    Private Sub Vacia_linea(ByVal Grid_Num As Short)

        Dim A As Short

        For A = 0 To Campos_Grid(Grid_Num).Columns.Count - 1
            Texto(Campos_Grid(Grid_Num).Columns(A).ColumnName).Text = ""
        Next

    End Sub
    ''' <summary>
    ''' Loads the grid's current row into its text boxes and marks each one unmodified. An empty
    ''' grid starts an insertion instead, unless Ins is "N". Deshabilita_Cambio_Grid and
    ''' Editando_NumGrid are held only while the fields are filled.
    ''' </summary>
    Private Sub Edita_linea(ByVal Num_Grid As Short)

        Dim Col_ds As Short, Posicion As Short
        Dim COLUMNA As MiTextbox, Condicion As String

        Campos_Grid_Disable(Num_Grid, False, True) '<-ESTO ES EL COMPLEMENTO DE EDITA_TEXTO

        If GridDs(Num_Grid).Tables.Count = 0 Then Exit Sub
        If GridDs(Num_Grid).Tables(0).Rows.Count <= 0 Then

            If Grid(Num_Grid).Ins <> "N" Then
                Inserta_Linea(Num_Grid)
                Exit Sub
            End If

            Exit Sub

        End If

        Deshabilita_Cambio_Grid = True

        Editando_NumGrid = Num_Grid

        For Posicion = 0 To Campos_Grid(Num_Grid).Columns.Count - 1
            COLUMNA = Texto(Campos_Grid(Num_Grid).Columns(Posicion).ColumnName)
            ' Matches text boxes to dataset columns by RTrim of Nombre. The grid is then read at
            ' that dataset column index, so grid and dataset column positions must agree.
            Col_ds = GridDs(Num_Grid).Tables(0).Columns.IndexOf(RTrim(COLUMNA.Nombre))
            If Col_ds <> -1 Then
                COLUMNA.Text = RCadena(Grid(Num_Grid).Item(Grid(Num_Grid).CurrentRowIndex, Col_ds))  'OJO
                Edita_Texto(COLUMNA)
                ' The link marks follow the line loaded, as a record's do (Copy_Dt_Mk), so that
                ' saving the line checks them for its own values.
                If COLUMNA.En1 <> "" Then Haz_Enlazas(COLUMNA, False, True)
                ' Resets the caption flag that Llena_Campos passes to Campos_Mod, so an unchanged
                ' field is sent as DBNull.
                Campos.Columns(COLUMNA.Nombre).Caption = Set_Campos_Mod(Campos.Columns(COLUMNA.Nombre).Caption, False, Campos.Columns(COLUMNA.Nombre).ColumnName)
            Else
                COLUMNA.ReadOnly = True
                Color_Texto(COLUMNA, False)
                ' Warnings are keyed "FIELD-GRID" in Glo_Avisos by substring search. Only a "No"
                ' answer adds the key; "Yes" keeps warning on each edit.
                If InStr(Glo_Avisos, Campos_Grid(Num_Grid).Columns(Posicion).ColumnName & "-" & Grid(Num_Grid).Nombre) = 0 Then
                    If COLUMNA.Visible Then
                        If MsgBox("AVISO IMPORTANTE: El campo " & Campos_Grid(Num_Grid).Columns(Posicion).ColumnName & " no puede editarse. Debe incluirlo en la lista " & Grid(Num_Grid).Nombre & Chr(13) & "¿Pinche en No para que no vuelva a avisar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Glo_Avisos = Glo_Avisos & Campos_Grid(Num_Grid).Columns(Posicion).ColumnName & "-" & Grid(Num_Grid).Nombre
                        End If
                    End If
                End If
            End If

        Next

        ' After loading, Aac actions run only if they contain "COND-EDITA".
        Condicion = Grid(Num_Grid).Aac
        If Condicion <> "" Then
            If InStr(Condicion, "COND-EDITA") > 0 Then
                Procesa_Acciones(Condicion)
            End If
        End If

        Editando_NumGrid = -1
        Deshabilita_Cambio_Grid = False

    End Sub

    ''' <summary>
    ''' Builds Comm_Envio for the target screen from Loc_Envio and then hides, minimizes or closes
    ''' this form. Get_Campos item 1 is the target and item 2 goes next, followed by "1". From item
    ''' 4 on, items come in destination and origin pairs. Example: target "U-X", item 2 "K" and the
    ''' pair "CODCLI", "CODCLI" give "U-X|K|1|CODCLI|value".
    ''' </summary>
    Private Sub Envia()
        Dim TAcf() As String, Lin As Short, C As Short, Texto_Envio As String
        Dim CmpOri As String, CmpDst As String

        ' Nothing is sent when Loc_Envio is empty or names only this screen's own file.
        If Loc_Envio = "" Or Loc_Envio = "|" & Fic & "|" Then
            Exit Sub
        End If

        ' When both keypad flags are set, they are cleared and nothing is sent.
        If Glo_PulsandoTeclaTACTEC And Glo_AbriendoPantaPorTeclaTACTEC Then
            Glo_PulsandoTeclaTACTEC = False
            Glo_AbriendoPantaPorTeclaTACTEC = False
            Exit Sub
        End If

        Enviando = True


        ' A record being added or modified must save first. If Graba_Datos fails, nothing is sent
        ' and Enviando is reset.
        If ((Es_Modi = True Or Es_Alta = True) AndAlso Graba_Datos("") = False) Then
            Enviando = False
            Exit Sub
        End If

        TAcf = Get_Campos(Loc_Envio)
        Comm_Envio = TAcf(1) & "|" & TAcf(2) & "|" & "1"

        For Lin = 4 To UBound(TAcf) - 1 Step 2
            CmpDst = TAcf(Lin)
            CmpOri = TAcf(Lin + 1)
            ' TIPFRM "X" screens append only the value, without the destination name.
            If Fila_Frm(0).Item("TIPFRM") = "X" Then
                If Mid(CmpOri, 1, 3) = "FUN" Or Mid(CmpOri, 1, 4) = "(FUN" Then
                    Comm_Envio = Comm_Envio & "|" & Procesa_Funcion(CmpOri)
                Else
                    Comm_Envio = Comm_Envio & "|" & Texto(CmpOri).Text
                End If
            Else
                If Hay_Lista Then
                    ' A pair whose origin is blank is skipped entirely.
                    If Not Nada(CmpOri, False) Then
                        Dim ES_LISTA As Boolean
                        ES_LISTA = False
                        ' An origin longer than the file name and ending in it is a list column.
                        ' Example: Fic "CLI" and CmpOri "CODCLI" qualify. Its value comes from the
                        ' text box when adding, is empty when there is no current row, and
                        ' otherwise comes from the list row.
                        If Len(CmpOri) > Lfic Then
                            If Mid(CmpOri, Len(CmpOri) - Lfic + 1, Lfic) = Fic Then
                                ES_LISTA = True
                            End If
                        End If
                        If ES_LISTA Then  'Tiene la longitud del fichero y acaba en fic
                            C = ListaDs.Tables(0).Columns.IndexOf(CmpOri)
                            If C <> -1 Then
                                If Es_Alta Then
                                    Comm_Envio = Comm_Envio & "|" & CmpDst & "|" & Texto(CmpOri).Text
                                ElseIf (Lista.CurrentRowIndex = -1) Then 'Es_Modi and
                                    Comm_Envio = Comm_Envio & "|" & CmpDst & "|"
                                Else
                                    Comm_Envio = Comm_Envio & "|" & CmpDst & "|" & Lista.Item(Lista.CurrentRowIndex, C)  'Es_modi
                                End If
                            Else
                                Comm_Envio = Comm_Envio & "|" & CmpDst & "|"
                            End If
                        Else
                            If InStr(CmpOri, "@L-") > 0 Then
                                Comm_Envio = Comm_Envio & "|" & CmpDst & "|" & Traduce_Campos(CmpOri, False)
                            Else
                                ' An origin that is not a text box name is sent as literal text.
                                If Existe_Texto(CmpOri) Then
                                    Comm_Envio = Comm_Envio & "|" & CmpDst & "|" & Texto(CmpOri).Text
                                Else
                                    Comm_Envio = Comm_Envio & "|" & CmpDst & "|" & CmpOri
                                End If
                            End If
                        End If
                    End If
                Else
                    If Existe_Texto(CmpOri) Then
                        Texto_Envio = Texto(CmpOri).Text
                    Else
                        Texto_Envio = Traduce_Campos(CmpOri, False)
                    End If
                    ' Only this branch escapes "|" inside values, as "\|".
                    Comm_Envio = Comm_Envio & "|" & CmpDst & "|" & Replace(Texto_Envio, "|", "\|")
                End If

            End If
        Next
        Enviando = False
        ' A pending addition or modification is cancelled once the message is built.
        If (Es_Modi = True Or Es_Alta = True) Then
            Cancelar()
        End If

        Last_Pantalla = Pantalla
        ' Screens kept in Pantallas_Ram, with a valid IdPantalla, are hidden, or minimized for the
        ' two Empresa codes checked, instead of closed.
        If Pantalla_En_Lista(Pantallas_Ram, Pantalla) And IdPantalla <> -1 Then
            If Not (Empresa("JALTEDOR") Or Empresa("NORRALIN")) Then
                Me.Visible = False
            Else
                WindowState = FormWindowState.Minimized
            End If
        Else
            If Pantalla = "U-CAL" Then
                Me.Visible = False
            End If
            Me.Close()
        End If

        ' With TECTAC "S", the target screen's form gets focus unless its Estado is "X" or "D".
        ' The Forms array is searched from index 1.
        If Par("TECTAC") = "S" And TAcf(1) <> "" Then
            For Lin = 1 To UBound(Forms)
                If Forms(Lin).Nombre = TAcf(1) Then
                    If Forms(Lin).Estado <> "X" And Forms(Lin).Estado <> "D" Then
                        Forms(Lin).Panta.Focus()
                    End If
                End If
            Next
        End If

    End Sub

#End Region 'Rutinas


End Class
