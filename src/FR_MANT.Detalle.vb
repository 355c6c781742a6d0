' Drives the detail grids of a maintenance form: moving the current row, inserting, saving and
' cancelling a line, and setting the toolbar for new, edit and idle modes. Every routine takes a
' GridNum that indexes parallel arrays: Grid for the grid control, GridDs for its DataSet whose
' first table holds the rows, Campos_Grid for the fields of the line being edited, and the
' Grid_Insert and Grid_Modif flags. Inserta_Linea appends a blank row and sets Grid_Insert.
' Graba_Detalle then passes the single row of Campos_Grid to Graba as an add ("A") or modify ("M")
' and clears both flags, while Cancela_Detalle removes the pending row instead. Mueve_Detalle
' cancels an invalid pending insert before moving, and status text for each move is written to
' Msg2.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports Meltavia.Enumerados
Imports [Select].Pdf
Imports Newtonsoft.Json
Imports System.Net.Http

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Advances the selection by one row. On the last row it only reselects that row and reports
    ''' "Última línea", with counts shown one-based: index 4 of 5 rows shows "5 de 5". When Enfoca
    ''' is true, focus returns to the LISCTR_ control named after the grid.
    ''' </summary>
    Private Sub MoveNext_Detalle(ByVal GridNum As Short, ByVal Enfoca As Boolean)

        ' Every later step reads Tables(0), so a DataSet without tables is left untouched.
        If GridDs(GridNum).Tables.Count = 0 Then Return

        ' On an empty table Rows.Count - 1 is -1, which equals a CurrentRowIndex of -1, so this
        ' branch also handles the empty grid and prints "No hay líneas".
        If Grid(GridNum).CurrentRowIndex = GridDs(GridNum).Tables(0).Rows.Count - 1 Then
            If Grid(GridNum).CurrentRowIndex <> -1 Then Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
            Call Normal_Msg2()
            If Grid(GridNum).Visible Then
                If GridDs(GridNum).Tables(0).Rows.Count = 0 Then
                    Msg2.Text = "### " & Grid(GridNum).Nombre & " ### No hay líneas"
                Else
                    Msg2.Text = "Última línea ### " & Grid(GridNum).Nombre & " ### " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
                End If
            End If
        Else
            ' When Msg2 already holds a "<< AVISO >>" text, it is neither restyled by Normal_Msg2
            ' nor cleared here.
            If InStr(Msg2.Text, "<< AVISO >>") = 0 Then
                Call Normal_Msg2()
                Msg2.Text = ""
            End If
            ' The old row is unselected before the index moves, so only the new row shows as
            ' selected.
            If Grid(GridNum).CurrentRowIndex <> -1 Then
                Grid(GridNum).UnSelect(Grid(GridNum).CurrentRowIndex)
                Grid(GridNum).CurrentRowIndex += 1
                Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
                Msg2.Text = "### " & Grid(GridNum).Nombre & " ### Línea " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
            End If
        End If
        If Enfoca Then Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
    End Sub

    ''' <summary>
    ''' Selects row 0 and, unlike the other moves, calls Registro_Grid for it. On an empty table
    ''' nothing is selected, but the "Primera línea" message is still written whenever the grid is
    ''' visible.
    ''' </summary>
    Private Sub MoveFirst_Detalle(ByVal GridNum As Short, ByVal Enfoca As Boolean)

        If GridDs(GridNum).Tables.Count = 0 Then Return

        If Grid(GridNum).CurrentRowIndex <> -1 Then Grid(GridNum).UnSelect(Grid(GridNum).CurrentRowIndex)
        If GridDs(GridNum).Tables(0).Rows.Count > 0 Then
            Grid(GridNum).CurrentRowIndex = 0
            Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
            Call Registro_Grid(GridNum)
        End If
        Call Normal_Msg2()
        If Grid(GridNum).Visible Then Msg2.Text = "Primera línea ### " & Grid(GridNum).Nombre & " ### " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
        If Enfoca Then Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
    End Sub

    ''' <summary>
    ''' Selects the last row at index Rows.Count - 1: with 7 rows the index becomes 6 and the
    ''' message reads "7 de 7".
    ''' </summary>
    Private Sub MoveLast_Detalle(ByVal GridNum As Short, ByVal Enfoca As Boolean)

        If GridDs(GridNum).Tables.Count = 0 Then Return

        If Grid(GridNum).CurrentRowIndex <> -1 Then Grid(GridNum).UnSelect(Grid(GridNum).CurrentRowIndex)
        If GridDs(GridNum).Tables(0).Rows.Count > 0 Then
            Grid(GridNum).CurrentRowIndex = GridDs(GridNum).Tables(0).Rows.Count - 1
            Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
        End If
        Call Normal_Msg2()
        If Grid(GridNum).Visible Then
            If GridDs(GridNum).Tables(0).Rows.Count = 0 Then
                Msg2.Text = "### " & Grid(GridNum).Nombre & " ### No hay líneas"
            Else
                Msg2.Text = "Última línea ### " & Grid(GridNum).Nombre & " ### " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
            End If
        End If
        If Enfoca Then Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
    End Sub

    ''' <summary>
    ''' Appends a blank row and puts the form into line-creation state through Creando_Nueva_linea,
    ''' Grid_Insert and Nueva_Linea, then focuses the first editable field. A later Graba_Detalle or
    ''' Cancela_Detalle ends that state.
    ''' </summary>
    Private Sub Inserta_Linea(ByVal GridNum As Short)
        Dim Tecla As String

        ' Listas_Ordenadas is searched for the grid name between commas, so each entry in it
        ' must end with a comma.
        If (InStr("," & Listas_Ordenadas, "," & Grid(GridNum).Nombre & ",")) > 0 Then Call Actualiza_Grid(GridNum, True, "", True)

        ' Insertion stops when the grid is disabled, when Permite_Insertar_Linea is false, or when
        ' the form type is "M" and neither Es_Alta nor Es_Modi is set.
        If Not Grid(GridNum).Enabled Or Not Permite_Insertar_Linea Or ((Cadena(Fila_Frm(0)("TIPFRM")) = "M") And Not Es_Alta And Not Es_Modi) Then Exit Sub

        ' Ins values "N", "O" and "X" forbid new rows: the grid's Acc actions run and a message is
        ' shown instead. For "X", Graba_Detalle counts the line as saved without writing it.
        If Grid(GridNum).Ins = "N" Or Grid(GridNum).Ins = "O" Or Grid(GridNum).Ins = "X" Then
            Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
            Tecla = Grid(GridNum).Acc
            If Tecla <> "" Then
                Procesa_Acciones(Tecla)
            End If
            Msg2.Text = "No está permitido insertar líneas en " & Grid(GridNum).Nombre
            Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
            Exit Sub
        End If

        ' The empty first branch lets insertion go on when no HER-GRA button exists, so only an
        ' existing but disabled save button blocks it.
        If Not Existe_Boton("HER-GRA") Then

        ElseIf Not Boton("HER-GRA").Enabled Then
            Exit Sub
        End If

        ' Creando_Nueva_linea is set before the row exists and is reset at the end, after the Aan
        ' actions have run.
        Creando_Nueva_linea = True

        Grid_Insert(GridNum) = True
        Nueva_Linea = True
        Campos_Grid_Disable(GridNum, True, False)
        Call Textos_Lista_Defecto(GridNum)
        If Not GridDs(GridNum) Is Nothing Then
            If GridDs(GridNum).Tables.Count = 0 Then
                MsgBox("AVISO: Lista " & Grid(GridNum).Nombre & ". Definición incorrecta de datos. No puede insertar línea", MsgBoxStyle.SystemModal)
                Exit Sub
            End If
            ' QuitarNulos is applied to the last row, which is the one just added. The grid is
            ' refreshed before CurrentRowIndex is pointed at Rows.Count - 1, so the new row is
            ' displayed before it is selected.
            GridDs(GridNum).Tables(0).Rows.Add(GridDs(GridNum).Tables(0).NewRow)
            QuitarNulos(GridDs(GridNum).Tables(0).Rows(GridDs(GridNum).Tables(0).Rows.Count - 1), True, False, "")
            Grid(GridNum).Refresh()
            Grid(GridNum).CurrentRowIndex = GridDs(GridNum).Tables(0).Rows.Count - 1
            Call Activa_Primer_Campo_Grid(GridNum)
            ' The Aan actions run once the row exists. If they set Cancela_Accion, the flag is
            ' reset and the method returns at once, skipping the two assignments below.
            Tecla = Grid(GridNum).Aan
            If Tecla <> "" Then
                Call Procesa_Acciones(Tecla)
                If Cancela_Accion Then
                    Cancela_Accion = False
                    Exit Sub
                End If
            End If
            Permite_ActivaTab_Teclado = False

            Creando_Nueva_linea = False
        End If
    End Sub

    ''' <summary>
    ''' Focus goes first to the Foa field when it is visible and editable, coloured through
    ''' Color_Texto while Deshabilita_Edicion is true. Otherwise it goes to the last key field and
    ''' then to the first visible, editable column of Campos_Grid. Activando_Primer_Campo_Grid is
    ''' true throughout and is cleared on both exits.
    ''' </summary>
    Private Sub Activa_Primer_Campo_Grid(ByVal GridNum As Short)
        Dim J As Short

        Activando_Primer_Campo_Grid = True
        If Grid(GridNum).Foa <> "" Then
            If MTxt(ITxt(Grid(GridNum).Foa)).Visible And Not MTxt(ITxt(Grid(GridNum).Foa)).ReadOnly Then
                Deshabilita_Edicion = True
                MTxt(ITxt(Grid(GridNum).Foa)).Focus()
                Color_Texto(MTxt(ITxt(Grid(GridNum).Foa)), True)
                Deshabilita_Edicion = False
                Activando_Primer_Campo_Grid = False
                Exit Sub
            End If
        End If
        ' The loop below still runs after this step, so the first visible, editable column in
        ' Campos_Grid order is the one that ends up focused.
        If Ultimo_Campo_Clave_Grid(GridNum) <> "" Then
            If MTxt(ITxt(Ultimo_Campo_Clave_Grid(GridNum))).Visible And Not MTxt(ITxt(Ultimo_Campo_Clave_Grid(GridNum))).ReadOnly Then
                MTxt(ITxt(Ultimo_Campo_Clave_Grid(GridNum))).Focus()
            End If
        End If
        For J = 0 To Campos_Grid(GridNum).Columns.Count - 1
            If MTxt(ITxt(Campos_Grid(GridNum).Columns(J).ColumnName)).Visible And Not MTxt(ITxt(Campos_Grid(GridNum).Columns(J).ColumnName)).ReadOnly Then
                MTxt(ITxt(Campos_Grid(GridNum).Columns(J).ColumnName)).Focus()
                Exit For
            End If
        Next J
        Activando_Primer_Campo_Grid = False
    End Sub

    ''' <summary>
    ''' Returns the cached Grid.Ult name, or else scans the columns from last to first for one whose
    ''' text control is not ReadOnly and caches it. With columns A, B, C and only C read-only, the
    ''' result is B. When every column is read-only it returns "" and nothing is cached, so the next
    ''' call scans again.
    ''' </summary>
    Private Function Ultimo_Campo_Grid(ByVal GridNum As Short) As String
        Dim J As Short
        If Grid(GridNum).Ult <> "" Then
            Return Grid(GridNum).Ult
        End If
        For J = Campos_Grid(GridNum).Columns.Count - 1 To 0 Step -1
            If Not MTxt(ITxt(Campos_Grid(GridNum).Columns(J).ColumnName)).ReadOnly Then
                Grid(GridNum).Ult = Campos_Grid(GridNum).Columns(J).ColumnName
                Return Grid(GridNum).Ult
            End If
        Next J
        Return ""
    End Function


    ''' <summary>
    ''' Saves the line held in row 0 of Campos_Grid. The steps run in this order: Condicion_Grid, a
    ''' choice between add and modify, the optional Aag actions (which can cancel and return False),
    ''' Llena_Campos_Detalle, then Graba into the grid's Fic table. On failure the edit is restored
    ''' and the method returns early. On success the fields are copied back, the Acm and Aac actions
    ''' run when HazAcciones is true, and the insert and modify flags are cleared.
    ''' </summary>
    Private Function Graba_Detalle(ByVal GridNum As Short, ByVal HazAcciones As Boolean, ByVal HazAag As Boolean) As Boolean
        Dim Fuera_Modifi, A_Grabar, Abre_Tran As Boolean
        Dim Tecla, Fun As String
        Dim Ej As Object
        Dim Campos_Para_Modifi() As String
        Dim Aviso_Detalle As String
        Dim Susti_Tablas_Ant As Boolean
        Dim Graba_Linea As Boolean

        Aviso_Detalle = ""
        ReDim Campos_Para_Modifi(0)
        Ej = Nothing

        ' With Ins "X" nothing is written, the result is True, and only the post-save steps from
        ' Quita_Campos_Modi_Deta onward run.
        If Grid(GridNum).Ins = "X" Then
            '------ añadido 01/07/2005 - esto ocurre si no puede haber detalle en lista grid, y se ha optado a insertar por el Text
            Graba_Detalle = True
            '---------------
        Else
            Condicion_Grid(GridNum, True, Fuera_Modifi, Aviso_Detalle, Campos_Para_Modifi)
            ' Tecla is "A" for a new line and "M" for a modified one, and is handed to Graba as
            ' such.
            If Grid_Insert(GridNum) Then
                Tecla = "A"
                Nueva_Linea = True
            Else
                Tecla = "M"
                Nueva_Linea = False
            End If
            If HazAag Then
                'Hacer Acciones,antes de grabar detalle
                Fun = Grid(GridNum).Aag
                If Fun <> "" Then
                    Procesa_Acciones(Fun)
                    If Cancela_Accion Then
                        Depura("##### AVISO: Cancelando la grabación del detalle " & Grid(GridNum).Nombre & " " & Clave_Txt_Grid_Textos(GridNum) & " no se grabará la línea ##### ", False)
                        Depura("#####        No ha grabado por esto ----> " & Fun, False)
                        Cancela_Accion = False
                        Return False
                    End If
                End If
            End If

            Call Llena_Campos_Detalle(GridNum)
            ' A cancellation raised by Llena_Campos_Detalle counts as success without writing
            ' anything. A_Grabar is set to True and Ha_Sido_Cancela_Gr records that it happened.
            If Cancela_Gr Then
                'debe venir de la función Llena_Campos_Detalle
                Ha_Sido_Cancela_Gr = True
                Cancela_Gr = False
                A_Grabar = True
                Graba_Detalle = True
            Else
                ' A grid with no Fic table has nothing to write, so the line counts as saved.
                If Grid(GridNum).Fic = "" Then
                    A_Grabar = True
                    Graba_Detalle = A_Grabar
                Else
                    ' On screen "U-CFG", Haz_Susti_Tablas is switched off for the Graba call and
                    ' restored from Susti_Tablas_Ant right after.
                    If Pantalla = "U-CFG" Then
                        Susti_Tablas_Ant = Haz_Susti_Tablas
                        Haz_Susti_Tablas = False
                    End If
                    Graba_Linea = True
                    ' Extra preparation applies only under this Empresa check, only to new lines
                    ' in the eight tables DFC to DRP, and only when the COD, TOT, CAN, PRE and KOU
                    ' columns all exist.
                    If Empresa("MELLENIA") Then
                        If Grid_Insert(GridNum) And (Grid(GridNum).Fic = "DFC" Or Grid(GridNum).Fic = "DAC" Or Grid(GridNum).Fic = "DPC" Or Grid(GridNum).Fic = "DRC" Or Grid(GridNum).Fic = "DFP" Or Grid(GridNum).Fic = "DAP" Or Grid(GridNum).Fic = "DPP" Or Grid(GridNum).Fic = "DRP") And (Grid_Modif(GridNum) Or Grid_Insert(GridNum)) Then
                            If Campos_Grid(GridNum).Columns.IndexOf("COD" & Grid(GridNum).Fic) <> -1 And Campos_Grid(GridNum).Columns.IndexOf("TOT" & Grid(GridNum).Fic) <> -1 And Campos_Grid(GridNum).Columns.IndexOf("CAN" & Grid(GridNum).Fic) <> -1 And Campos_Grid(GridNum).Columns.IndexOf("PRE" & Grid(GridNum).Fic) <> -1 And Campos_Grid(GridNum).Columns.IndexOf("KOU" & Grid(GridNum).Fic) <> -1 Then
                                ' A line with an empty code is not written. A_Grabar keeps its
                                ' initial False, so the line goes through the failure path below.
                                If Not Nada(Campos_Grid(GridNum).Rows(0)("COD" & Grid(GridNum).Fic)) Then
                                    ' A zero total with a code present marks KOU as "U", but only
                                    ' if KOU is still empty.
                                    If Valor(Campos_Grid(GridNum).Rows(0)("TOT" & Grid(GridNum).Fic)) = 0 And Not Nada(Campos_Grid(GridNum).Rows(0)("COD" & Grid(GridNum).Fic)) Then
                                        If Nada(Campos_Grid(GridNum).Rows(0)("KOU" & Grid(GridNum).Fic)) Then
                                            Campos_Grid(GridNum).Rows(0)("KOU" & Grid(GridNum).Fic) = "U"
                                        End If
                                    End If

                                    ' A zero UNI is copied from CAN and falls back to 1. With CAN
                                    ' 3, UNI becomes 3; with CAN 0, UNI becomes 1.
                                    If Valor(Campos_Grid(GridNum).Rows(0)("UNI" & Grid(GridNum).Fic)) = 0 And Not Nada(Campos_Grid(GridNum).Rows(0)("COD" & Grid(GridNum).Fic)) Then
                                        Campos_Grid(GridNum).Rows(0)("UNI" & Grid(GridNum).Fic) = Campos_Grid(GridNum).Rows(0)("CAN" & Grid(GridNum).Fic)
                                        If Valor(Campos_Grid(GridNum).Rows(0)("UNI" & Grid(GridNum).Fic)) = 0 Then
                                            Campos_Grid(GridNum).Rows(0)("UNI" & Grid(GridNum).Fic) = 1
                                        End If
                                    End If

                                    ' TOT is recalculated from the whole row by Total_Linea after
                                    ' UNI and KOU are settled, so the stored total reflects those
                                    ' defaults.
                                    Campos_Grid(GridNum).Rows(0)("TOT" & Grid(GridNum).Fic) = Total_Linea(Campos_Grid(GridNum).Rows(0), Grid(GridNum).Fic, 2)
                                Else
                                    Graba_Linea = False
                                End If
                            End If
                        End If
                    End If
                    ' A_Grabar is read after this call as the outcome of the write. Ej is later
                    ' used for the ACTLIN functions.
                    If Graba_Linea Then Graba(Grid(GridNum).Fic, Campos_Grid(GridNum).Rows(0), Tecla, Cnn, A_Grabar, Ej, "", Fic_Logicos, "", "")
                    If Pantalla = "U-CFG" Then
                        Haz_Susti_Tablas = Susti_Tablas_Ant
                    End If
                    Graba_Detalle = A_Grabar
                End If
            End If
            If Tecla <> "A" Then Nueva_Linea = False
            Modificando_Linea = False
            ' When the write fails, a new line whose key already exists gets a highlighted "ya
            ' existente" message. A modified line is reloaded through Edita_linea and its
            ' Grid_Modif flag is cleared. A Right then Left keystroke is sent to the focused
            ' control. The early return skips the flag reset at the end, so Grid_Insert stays set
            ' for another attempt.
            If Not A_Grabar Then
                If Grid_Insert(GridNum) Then
                    If Existe_Clave_Grid(GridNum) Then
                        Call Resalta_Msg2()
                        Msg2.Text = "*** Línea " & Clave_Txt_Grid_Textos(GridNum) & " ya existente ***"
                    End If
                ElseIf Grid_Modif(GridNum) Then
                    Call Edita_linea(GridNum)
                    Grid_Modif(GridNum) = False
                End If
                SendKeys.Send("{RIGHT}")
                SendKeys.Send("{LEFT}")
                Return Graba_Detalle
            End If
        End If

        ' Only a successful save clears the modified-field marks and copies the saved values back
        ' into the text fields.
        If Graba_Detalle Then
            Call Quita_Campos_Modi_Deta(GridNum)
            Call Copia_Txt_Detalle(GridNum)
        End If

        ' After the Acm actions, the ACTLIN functions are called when Fun contains ACTLIN-DCT or
        ' ACTLIN-DPT, or any ACTLIN- while SqlServer is false. If Graba left Ej as Nothing, a
        ' DataSet holding an empty clone of the Campos_Grid structure is passed instead.
        If HazAcciones Then

            Fun = Grid(GridNum).Acm
            If Fun <> "" Then
                Procesa_Acciones(Fun)

                If InStr(Fun, "ACTLIN-DCT") > 0 Or InStr(Fun, "ACTLIN-DPT") > 0 Or (InStr(Fun, "ACTLIN-") > 0 And Not SqlServer) Then 'si hay codmaes que actualizo para que queden cargadas las lineas del detalle
                    If IsNothing(Ej) Then
                        Ej = New DataSet
                        Ej.Tables.Add(Campos_Grid(GridNum).Clone)
                    End If
                    If Ej.Tables.count > 0 Then Call Procesa_Funciones_ActLin(Fun, Ej.Tables(0), Campos_Grid(GridNum), GridNum)
                End If
            End If
        End If

        ' The Aac actions always run after the Acm and ACTLIN processing.
        If HazAcciones Then
            Fun = Grid(GridNum).Aac
            If Fun <> "" Then Procesa_Acciones(Fun)
        End If

        ' Both flags are cleared and Campos_Grid_Disable runs with False, True, which returns the
        ' grid from editing to browsing.
        Grid_Modif(GridNum) = False
        Grid_Insert(GridNum) = False
        Estaba_En_Campo_Grid = False
        Campos_Grid_Disable(GridNum, False, True)
        Ej = Nothing
    End Function

    ''' <summary>
    ''' Discards the current line edit. A plain modification only clears Grid_Modif and the
    ''' modified-field marks. For a pending insert the last row, which Inserta_Linea added, is
    ''' removed. J holds the row count from before that removal: with 3 rows J is 3, two rows remain
    ''' and index 1 becomes current. Cancelando_Detalle is true for the duration.
    ''' </summary>
    Private Sub Cancela_Detalle(ByVal GridNum As Short, ByVal Wopcion As String)
        Dim J As Short
        If GridDs(GridNum).Tables.Count = 0 Then Exit Sub

        Cancelando_Detalle = True
        J = GridDs(GridNum).Tables(0).Rows.Count
        Grid_Modif(GridNum) = False
        Call Quita_Campos_Modi_Deta(GridNum)
        If Grid_Insert(GridNum) Then
            Grid_Insert(GridNum) = False
            Nueva_Linea = False
            If GridDs(GridNum).Tables(0).Rows.Count > 0 Then
                GridDs(GridNum).Tables(0).Rows.RemoveAt(GridDs(GridNum).Tables(0).Rows.Count - 1)
                Grid(GridNum).Refresh()
                Grid(GridNum).CurrentRowIndex = GridDs(GridNum).Tables(0).Rows.Count - 1
            End If
            ' When other rows remain, the new current row is put back into editing unless Wopcion
            ' is "NO-EDITA". When the grid is left empty, the fields are disabled and emptied, and
            ' a cancel coming from "GRIDTEXT_KEYDOWN" immediately starts a fresh line.
            If J > 1 Then
                If Wopcion <> "NO-EDITA" Then Call Edita_linea(GridNum)
                Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
                If Grid(GridNum).CurrentRowIndex <> -1 Then Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
            Else
                Call Campos_Grid_Disable(GridNum, False, False)
                Call Vacia_linea(GridNum)
                If Wopcion = "GRIDTEXT_KEYDOWN" Then
                    Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
                    Inserta_Linea(GridNum)
                End If
            End If
        End If
        Cancelando_Detalle = False
    End Sub

    ''' <summary>
    ''' Direcc -1 moves up and 1 moves down; any other value only resets Genera_Insercion. A pending
    ''' insert that fails Linea_ok is cancelled, and the method returns before Genera_Insercion is
    ''' touched.
    ''' </summary>
    Private Sub Mueve_Detalle(ByVal GridNum As Short, ByVal Direcc As Short, ByRef Genera_Insercion As Boolean)
        If Grid_Insert(GridNum) Then
            If Not Linea_ok(GridNum) Then
                Call Cancela_Detalle(GridNum, "")
                Exit Sub
            End If
        End If
        Genera_Insercion = False
        If Direcc = -1 Then
            ' At row 0 nothing moves, and "Primera línea" is shown only when a row is current.
            If Grid(GridNum).CurrentRowIndex > 0 Then
                If Grid(GridNum).CurrentRowIndex <> -1 Then Grid(GridNum).UnSelect(Grid(GridNum).CurrentRowIndex)
                Grid(GridNum).CurrentRowIndex -= 1
                Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
            Else
                Call Normal_Msg2()
                If Grid(GridNum).Visible Then
                    If Grid(GridNum).CurrentRowIndex <> -1 Then
                        Msg2.Text = "Primera línea ### " & Grid(GridNum).Nombre & " ### " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
                    End If
                End If
                Exit Sub
            End If
        ElseIf Direcc = 1 Then
            If GridDs(GridNum).Tables.Count > 0 Then
                ' Past the last row, and also on an empty table where -1 equals Rows.Count - 1,
                ' Genera_Insercion is set to True so the caller can start a new line.
                If Grid(GridNum).CurrentRowIndex < GridDs(GridNum).Tables(0).Rows.Count - 1 Then
                    If Grid(GridNum).CurrentRowIndex <> -1 Then Grid(GridNum).UnSelect(Grid(GridNum).CurrentRowIndex)
                    Grid(GridNum).CurrentRowIndex += 1
                    Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
                Else
                    Call Normal_Msg2()
                    If Grid(GridNum).Visible Then
                        If GridDs(GridNum).Tables(0).Rows.Count = 0 Then
                            Msg2.Text = "### " & Grid(GridNum).Nombre & " ### No hay líneas"
                        Else
                            Msg2.Text = "Última línea ### " & Grid(GridNum).Nombre & " ### " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
                        End If
                    End If
                    Genera_Insercion = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the toolbar for a new record with screen state "M". Save and Cancel are enabled unless
    ''' their button's Act is "N", Send is enabled under the same rule, and navigation, new, delete,
    ''' modify and printing are disabled.
    ''' </summary>
    Private Sub Tb_Altas()

        Call Titulo_Pantalla("Altas")
        Lista.Enabled = False
        Call LisCtr_Enable(False)
        Controls(Ind_Ace).Enabled = False
        If Boton("HER-GRA").Act <> "N" Then Controls(Ind_Gra).Enabled = True
        Call Cambia_Estado_Pantalla(IdPantalla, "M")
        If Boton("HER-CAN").Act <> "N" Then Controls(Ind_Can).Enabled = True
        Controls(Ind_Bus).Enabled = False
        Controls(Ind_Pri).Enabled = False
        Controls(Ind_Ant).Enabled = False
        Controls(Ind_Sig).Enabled = False
        Controls(Ind_Ult).Enabled = False
        Controls(Ind_Alt).Enabled = False
        Controls(Ind_Baj).Enabled = False
        Controls(Ind_Mod).Enabled = False
        If Boton("HER-ENV").Act <> "N" Then Controls(Ind_Env).Enabled = True
        ' Enviable being false disables Send even when its Act allowed it.
        If Not Enviable Then Boton("HER-ENV").Enabled = False
        Controls(Ind_Imp).Enabled = False
        Controls(Ind_Im1).Enabled = False
        Controls(Ind_Im2).Enabled = False
    End Sub

    ''' <summary>
    ''' Matches Tb_Altas except for Cancel, which stays disabled when its Act is "M".
    ''' </summary>
    Private Sub Tb_Modifica()

        Call Titulo_Pantalla("Modificar")
        Lista.Enabled = False
        Call LisCtr_Enable(False)
        Controls(Ind_Ace).Enabled = False
        If Boton("HER-GRA").Act <> "N" Then Controls(Ind_Gra).Enabled = True
        Call Cambia_Estado_Pantalla(IdPantalla, "M")
        If Boton("HER-CAN").Act <> "N" Then
            If Boton("HER-CAN").Act = "M" Then
                Controls(Ind_Can).Enabled = False
            Else
                Controls(Ind_Can).Enabled = True
            End If
        End If
        Controls(Ind_Bus).Enabled = False
        Controls(Ind_Pri).Enabled = False
        Controls(Ind_Ant).Enabled = False
        Controls(Ind_Sig).Enabled = False
        Controls(Ind_Ult).Enabled = False
        Controls(Ind_Alt).Enabled = False
        Controls(Ind_Baj).Enabled = False
        Controls(Ind_Mod).Enabled = False
        If Boton("HER-ENV").Act <> "N" Then Controls(Ind_Env).Enabled = True
        If Not Enviable Then Boton("HER-ENV").Enabled = False
        Controls(Ind_Imp).Enabled = False
        Controls(Ind_Im1).Enabled = False
        Controls(Ind_Im2).Enabled = False
    End Sub

    ''' <summary>
    ''' Sets the idle toolbar with screen state "-". Search, print and new are enabled (search and
    ''' new only when their Act is not "N"), and everything else is disabled. HER-ALT is checked
    ''' with Existe_Boton first, while HER-BUS is read without that check.
    ''' </summary>
    Private Sub Tb_Normal()

        Call Titulo_Pantalla("")
        Lista.Enabled = False
        Call LisCtr_Enable(False)
        Controls(Ind_Ace).Enabled = False
        Controls(Ind_Gra).Enabled = False
        Call Cambia_Estado_Pantalla(IdPantalla, "-")
        Controls(Ind_Can).Enabled = False
        If Boton("HER-BUS").Act <> "N" Then Controls(Ind_Bus).Enabled = True
        Controls(Ind_Pri).Enabled = False
        Controls(Ind_Ant).Enabled = False
        Controls(Ind_Sig).Enabled = False
        Controls(Ind_Ult).Enabled = False
        If Existe_Boton("HER-ALT") Then
            If Boton("HER-ALT").Act <> "N" Then Controls(Ind_Alt).Enabled = True
        End If
        Controls(Ind_Baj).Enabled = False
        Controls(Ind_Mod).Enabled = False
        Controls(Ind_Env).Enabled = False
        Controls(Ind_Imp).Enabled = True
        Controls(Ind_Im1).Enabled = True
        Controls(Ind_Im2).Enabled = True
    End Sub

End Class
