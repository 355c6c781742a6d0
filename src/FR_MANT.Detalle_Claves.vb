' Drives the editing state of a maintenance form that shows a master list and numbered detail
' grids. Toolbar helpers switch between selection and consultation modes, and a grid routine
' decides which text boxes are read-only from the insert/modify flags and each field's action
' code. Detail routines copy text box values into a one-row Campos_Grid table and into the grid's
' DataSet row, and build key strings and row filters from the columns marked Unique. Linea_ok
' validates a detail line before Act_Des_Lis saves or cancels it, so a pending line is always
' settled before the grid is toggled.
Imports System.Data.SqlClient
Imports Microsoft.PointOfService
Imports Microsoft.Reporting.WinForms
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit
Imports Newtonsoft.Json.Linq

Partial Public Class FR_MANT


#Region "-- DISEÑO"

    Inherits System.Windows.Forms.Form

    ' VARIABLES PARA CADA FORMULARIO
    ' CREO UN DataGrid y un DataSet EN CADA FICHERO AUXILIAR

    ' M. MANTENIMIENTO DE PEDIDOS (ALGUNAS VARIABLES)

    ' Índices de los botones.



#End Region

#Region "-- ESTADOS Y PROTECCIÓN"
    ''' <summary>
    ''' Selection mode runs only when a list exists. Accept and Cancel open unless their button
    ''' action is "N", and every other toolbar control is turned off along with the list.
    ''' </summary>
    Private Sub Tb_Selecc()
        If Hay_Lista Then
            Titulo_Pantalla("Seleccionar")
            Lista.Enabled = False
            LisCtr_Enable(False)
            If Boton("HER-ACE").Act <> "N" Then
                Controls.Item(Ind_Ace).Enabled = True
            End If
            Controls.Item(Ind_Gra).Enabled = False
            Cambia_Estado_Pantalla(IdPantalla, "-")
            If Boton("HER-CAN").Act <> "N" Then
                Controls.Item(Ind_Can).Enabled = True
            End If
            Controls.Item(Ind_Bus).Enabled = False
            Controls.Item(Ind_Imp).Enabled = False
            Controls.Item(Ind_Im1).Enabled = False
            Controls.Item(Ind_Im2).Enabled = False
            Controls.Item(Ind_Pri).Enabled = False
            Controls.Item(Ind_Ant).Enabled = False
            Controls.Item(Ind_Sig).Enabled = False
            Controls.Item(Ind_Ult).Enabled = False
            Controls.Item(Ind_Alt).Enabled = False
            Controls.Item(Ind_Baj).Enabled = False
            Controls.Item(Ind_Mod).Enabled = False
            Controls.Item(Ind_Env).Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Consultation mode re-enables the list and printing, and opens search, add, delete and modify
    ''' only where the button exists and its action is not "N".
    ''' </summary>
    Private Sub Tb_Consulta()
        Titulo_Pantalla("Consultar")
        Lista.Enabled = True
        LisCtr_Enable(True)
        Controls.Item(Ind_Ace).Enabled = False
        Controls.Item(Ind_Gra).Enabled = False
        Cambia_Estado_Pantalla(IdPantalla, "-")
        If Boton("HER-CAN").Act <> "N" Then
            Controls.Item(Ind_Can).Enabled = True
        End If
        If Boton("HER-BUS").Act <> "N" Then
            Controls.Item(Ind_Bus).Enabled = True
        End If
        If Existe_Boton("HER-ALT") AndAlso Boton("HER-ALT").Act <> "N" Then
            Controls.Item(Ind_Alt).Enabled = True
        End If
        If Existe_Boton("HER-BAJ") AndAlso Boton("HER-BAJ").Act <> "N" Then
            Controls.Item(Ind_Baj).Enabled = True
        End If
        If Existe_Boton("HER-MOD") AndAlso Boton("HER-MOD").Act <> "N" Then
            Controls.Item(Ind_Mod).Enabled = True
        End If
        ' The send control is enabled from its action code, and the button's own Enabled state
        ' then follows Enviable, so both must allow it for sending to work.
        If Existe_Boton("HER-ENV") Then
            If Boton("HER-ENV").Act <> "N" Then
                Controls.Item(Ind_Env).Enabled = True
            End If
            If Not Enviable Then
                Boton("HER-ENV").Enabled = False
            Else
                Boton("HER-ENV").Enabled = True
            End If
        End If
        Controls.Item(Ind_Imp).Enabled = True
        Controls.Item(Ind_Im1).Enabled = True
        Controls.Item(Ind_Im2).Enabled = True
    End Sub

    ''' <summary>
    ''' NumGrid 0 means the master key fields plus every grid; a positive value touches only that
    ''' grid. Key fields are locked except for insert, and non-key fields follow their action code
    ''' ("N" locked, "M" editable only while the grid inserts, "L" left as is).
    ''' </summary>
    Private Sub Campos_Grid_Disable(NumGrid As Short, Inserta As Boolean, Modifica As Boolean)
        If Pantalla = "U-DPCM" Then
            Exit Sub
        End If
        Dim NumCampo, Ind, j As Short
        Dim Texto1 As MiTextbox
        Dim Pa1 As String = ""
        Dim ActCmp As String
        Dim PermisoA As Boolean


        'col_edit pk_activo, ninguna
        If NumGrid = 0 And Not Inserta Then
            For NumCampo = 1 To UBound(CamposLis)
                If Campos.Columns.IndexOf(CamposLis(NumCampo)) <> -1 Then
                    If Campos.Columns(CamposLis(NumCampo)).Unique Or Pa1 = "*" Then
                        Texto(CamposLis(NumCampo)).ReadOnly = True
                        'Si hay foco, respetar color de último control
                        If Cogiendo_Foco_De <> CamposLis(NumCampo) Then Color_Texto(Texto(CamposLis(NumCampo)), False)
                        Enable_Cuadro(Texto(CamposLis(NumCampo)))
                    End If
                End If
            Next
        End If

        'col_edit grid, pro1
        If Pa1 <> "*" Then

            ' NumGrid 0 means all grids from 1 to Tot_Grids. NumGrid is then reassigned as the
            ' loop's upper bound, and each grid j is read by its own index below.
            If NumGrid = 0 Then
                NumGrid = Tot_Grids
                Ind = 1
            Else
                Ind = NumGrid
            End If
            For j = Ind To NumGrid

                Pa1 = Grid(j).Pa1

                ''col_edit campo, lin_edit
                For NumCampo = 0 To Campos_Grid(j).Columns.Count - 1
                    Texto1 = Texto(Campos_Grid(j).Columns(NumCampo).ColumnName)
                    If Campos_Grid(j).Columns(NumCampo).Unique Then
                        Texto1.ReadOnly = True
                        'Si hay foco, respetar color de último control
                        If Cogiendo_Foco_De <> Texto1.Nombre Then Color_Texto(Texto1, False)
                        If Inserta Then
                            ' Si es inserción debes permitir teclear los campos clave que no sean colaterales y la acción 
                            ' del campo esté activa
                            If InStr(Grid(j).Con, Campos_Grid(j).Columns(NumCampo).ColumnName) = 0 AndAlso Texto1.Act <> "N" Then
                                Texto(Campos_Grid(j).Columns(NumCampo).ColumnName).ReadOnly = False
                                Color_Texto(Texto(Campos_Grid(j).Columns(NumCampo).ColumnName), False)
                            End If
                        End If
                    Else

                        ActCmp = Texto1.Act

                        If ActCmp <> "L" Then
                            If Inserta Then
                                If ActCmp = "N" Then
                                    Texto1.ReadOnly = True
                                Else
                                    If Not Saliendo Then ' Si la estamos elegiendo no aviso del campo vacio , se reactivará en insertar_ack
                                        Texto1.ReadOnly = False
                                    End If

                                End If
                            Else
                                If ActCmp = "N" Then
                                    Texto1.ReadOnly = True
                                Else
                                    If ActCmp = "M" Then '' Si solo en este momento es Modificable y no lo estamos insertando descativo..
                                        If Grid_Insert(j) Then
                                            Texto1.ReadOnly = False
                                        Else
                                            Texto1.ReadOnly = True
                                        End If

                                    Else 'Campo Activo
                                        ' When Modifica is True but permission is not granted,
                                        ' ReadOnly is not set here and keeps its previous value.
                                        If Modifica = False Then
                                            Texto1.ReadOnly = True
                                        Else
                                            'Alta, Baja, Modi
                                            PermisoA = False

                                            ' With both add and modify buttons present, editing
                                            ' needs Es_Alta or Es_Modi; without them, Modifica
                                            ' alone grants it. Either way the grid must also be
                                            ' enabled.
                                            If Existe_Boton("HER-ALT") And Existe_Boton("HER-MOD") Then
                                                If Es_Alta Or Es_Modi Then
                                                    PermisoA = True
                                                End If
                                            ElseIf Modifica Then 'Sin botones de agregar y modificar controla si es modificable el cuadro
                                                PermisoA = True
                                            End If
                                            If Grid(j).Enabled And PermisoA Then
                                                Texto1.ReadOnly = False
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        'Si hay foco, respetar color de último control
                        If Cogiendo_Foco_De <> Texto1.Nombre Then Color_Texto(Texto1, False)
                        Enable_Cuadro(Texto1)
                    End If
                    ' A grid whose Pa1 is "*" is locked outside insert unless a development flag
                    ' is set.
                    If Pa1 = "*" And Not Inserta And Not (GLO_Desarrollo Or GLO_DesarrolloBraletro) Then
                        Texto1.ReadOnly = True
                        Color_Texto(Texto1, False)
                    End If
                    ' Clears the typed-field marker when that field has just become read-only, so
                    ' it is no longer treated as the field being edited.
                    If Texto1.ReadOnly And Texto_Tecleado = Texto1.Nombre Then Texto_Tecleado = ""
                    Enable_Cuadro(Texto1)
                Next
            Next
        End If
    End Sub
#End Region

#Region "-- PARÁMETROS"

    Private Function Pone_Param(Tira As String) As String
        '@CUSTOME@CODP@ --> texto custome del articulo
        Dim K As Short
        Dim Sal As String = ""

        For K = 1 To Len(Tira) - 1
            Select Case Mid(Tira, K, 1)
                Case "@"
                    Sal += """" & Texto(Mid(Tira, K + 1, 6)).Text & """"
                    ' Adding 6 here plus the loop's own step of 1 lands K on the character just
                    ' after the field name.
                    K += 6
                Case Else
                    Sal += Mid(Tira, K, 1)
            End Select
        Next
        Return Sal
    End Function

    ''' <summary>
    ''' Rewrites the caption of master columns with no Campos_Lis entry (except the RTF column)
    ''' through Set_Campos_Mod with False, clearing the modifiable mark left on the caption.
    ''' </summary>
    Private Sub Quita_Campos_Modi()
        'Quita la m de los campos que devuelven modificables las store procedures

        Dim I As Short
        Dim Txt As MiTextbox

        For I = 0 To Campos.Columns.Count - 1
            If Campos_Lis(Campos.Columns(I).Caption) = "" And Campos.Columns(I).ColumnName <> CampoRtf Then
                Txt = Texto(Campos.Columns(I).ColumnName)
                Campos.Columns(I).Caption = Set_Campos_Mod(Campos.Columns(I).Caption, False, Campos.Columns(I).ColumnName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds Campos_Grid as a single row taken from the grid's text boxes. Numeric fields go
    ''' through Valor, and dates are stored only when IsDate accepts them, otherwise the column
    ''' keeps its default.
    ''' </summary>
    Private Sub Llena_Campos_Detalle(GridNum As Short)
        ' Llena la Linea activa del Grid

        Campos_Grid(GridNum).Clear()
        Dim nueva As DataRow = Campos_Grid(GridNum).NewRow()
        Dim campo As MiTextbox
        Dim Longitud As Short
        Dim Numcampo As Short
        Dim Modi As Boolean

        For Numcampo = 0 To nueva.Table.Columns.Count - 1
            campo = Texto(Campos_Grid(GridNum).Columns.Item(Numcampo).ColumnName)
            If campo.Tip = "N" Then
                nueva.Item(Numcampo) = Valor(campo.Text)
            ElseIf campo.Tip = "F" Then
                If IsDate(campo.Text) Then
                    nueva.Item(Numcampo) = campo.Text
                End If
            Else
                ' Text longer than the column's MaxLength is cut in the box itself and reported.
                ' For example, 14 characters against MaxLength 10 keep the first 10, and the
                ' message shows 14 as the original length.
                If nueva.Table.Columns(Numcampo).MaxLength > 0 And Len(campo.Text) > nueva.Table.Columns(Numcampo).MaxLength Then
                    Longitud = Len(campo.Text)
                    campo.Text = Mid(campo.Text, 1, nueva.Table.Columns(Numcampo).MaxLength)
                    MsgBox("AVISO: El texto " & Chr(13) & campo.Text & Chr(13) & Chr(13) & "de longitud " & Longitud & Chr(13) & Chr(13) & "Ha sido truncado por exceso de tamaño" & Chr(13) & Chr(13) & "Texto de pantalla : " & nueva.Table.Columns(Numcampo).ColumnName & " longitud máx. " & nueva.Table.Columns(Numcampo).MaxLength, MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal)
                End If
                nueva.Item(Numcampo) = campo.Text
            End If
            ' The mandatory mark is read from the master table Campos by the field name, so every
            ' grid column name must also exist in Campos.
            Modi = Campos_Mod(Campos.Columns(campo.Nombre).Caption)
            ' On SQL Server this overrides the value just written: non-key fields not marked
            ' modifiable are sent as DBNull.
            If SqlServer AndAlso Not Modi And Not Campos.Columns(campo.Nombre).Unique Then
                'Los campos no obligatorios de sql se rellenan a null
                nueva(campo.Nombre) = DBNull.Value
            End If
        Next

        Campos_Grid(GridNum).Rows.Add(nueva)
    End Sub

    ''' <summary>
    ''' Clears the modifiable mark on the Campos captions of every column in this grid, the detail
    ''' counterpart of Quita_Campos_Modi.
    ''' </summary>
    Private Sub Quita_Campos_Modi_Deta(GridNum As Short)
        'Quita la m de los campos que devuelven modificables las store procedures o que salen mandatory

        Dim I As Short
        Dim Campo As MiTextbox

        For I = 0 To Campos_Grid(GridNum).NewRow.Table.Columns.Count - 1
            Campo = Texto(Campos_Grid(GridNum).Columns.Item(I).ColumnName)
            Campos.Columns(Campo.Nombre).Caption = Set_Campos_Mod(Campos.Columns(Campo.Nombre).Caption, False, Campos.Columns(Campo.Nombre).ColumnName)
        Next
    End Sub

    ''' <summary>
    ''' A line still being inserted or modified is revalidated first. It is saved if valid and
    ''' cancelled if invalid or if the save fails, so no half-edited line survives the grid being
    ''' switched on or off.
    ''' </summary>
    Private Sub Act_Des_Lis(GridNum As Short, Activa As Boolean)
        Dim I As Short
        Dim Campo As MiTextbox

        If Grid_Insert(GridNum) Or Grid_Modif(GridNum) Then
            If Linea_ok(GridNum) Then ' se comprueba si de nuevo ok
                If Not Graba_Detalle(GridNum, True, True) Then Cancela_Detalle(GridNum, "")

            Else
                Cancela_Detalle(GridNum, "")
            End If
        End If

        If Activa Then
            Grid(GridNum).Enabled = True
        Else
            Grid(GridNum).Enabled = False
        End If

        ' After the pending line is settled, the scratch row is emptied, and every field of the
        ' grid is opened or locked to match Activa and then recoloured.
        Campos_Grid(GridNum).Clear()

        For I = 0 To Campos_Grid(GridNum).Columns.Count - 1
            Campo = Texto(Campos_Grid(GridNum).Columns.Item(I).ColumnName)

            If Activa Then
                Campo.ReadOnly = False
            Else
                Campo.ReadOnly = True
            End If
            Color_Texto(Campo, False)
        Next
    End Sub

    ''' <summary>
    ''' Writes the current text box values back into both the visible grid cell and the matching
    ''' DataSet row. Nothing happens when the grid has no DataSet or no tables.
    ''' </summary>
    Private Sub Copia_Txt_Detalle(GridNum As Short)
        ' Copio valores del grid a la logica, si no estoy insertando
        ' del 36-33 d impresion de albaran no puedo copiar al ds los campos

        If GridDs(GridNum) Is Nothing Then Exit Sub
        If GridDs(GridNum).Tables.Count = 0 Then Exit Sub

        Dim Txt As MiTextbox
        Dim Rw() As DataRow
        Dim nueva As DataRow
        Dim I, Columna As Short
        Dim Condicion As String

        ' While inserting, or when the grid's Ins is "X", the target is the current row. Otherwise
        ' the row is found by its key filter, with the current row as the fallback when no key
        ' filter can be built.
        If Grid_Insert(GridNum) Then
            ReDim Rw(0)
            If GridDs(GridNum).Tables(0).Rows.Count > 0 Then
                Rw(0) = GridDs(GridNum).Tables(0).Rows(Grid(GridNum).CurrentRowIndex)
            End If
        Else
            If Grid(GridNum).Ins = "X" Then
                ReDim Rw(0)
                If GridDs(GridNum).Tables(0).Rows.Count > 0 Then
                    Rw(0) = GridDs(GridNum).Tables(0).Rows(Grid(GridNum).CurrentRowIndex)
                End If
            Else
                Condicion = Condicion_Detalle(GridNum)
                If Condicion = "" Then
                    ReDim Rw(0)
                    If Grid(GridNum).CurrentRowIndex <> -1 Then
                        Rw(0) = GridDs(GridNum).Tables(0).Rows(Grid(GridNum).CurrentRowIndex)
                    End If
                Else
                    ' Select can return no rows. The empty array then has UBound -1, and the
                    ' DataSet write below is skipped while the grid cell is still updated.
                    Rw = GridDs(GridNum).Tables(0).Select(Condicion)
                End If
            End If
        End If

        nueva = Campos_Grid(GridNum).NewRow
        For I = 0 To nueva.Table.Columns.Count - 1
            Txt = Texto(Campos_Grid(GridNum).Columns(I).ColumnName)
            If Txt.Tip = "N" Then
                nueva.Item(I) = Valor(Txt.Text)
            ElseIf Txt.Tip = "F" Then
                If IsDate(Txt.Text) Then
                    nueva.Item(I) = Txt.Text
                End If
            Else
                nueva.Item(I) = Txt.Text
            End If

            If GridDs(GridNum).Tables.Count > 0 Then
                ' The grid cell and DataSet row are addressed by the column's position in the
                ' DataSet table, so grid column order must match the table order.
                Columna = GridDs(GridNum).Tables(0).Columns.IndexOf(Campos_Grid(GridNum).Columns(I).ColumnName)
                If Columna <> -1 And GridDs(GridNum).Tables(0).Rows.Count > 0 Then
                    'modificar la linea de ds que esta rellena y su grid correspondiente

                    Grid(GridNum).Item(Grid(GridNum).CurrentCell.RowNumber, Columna) = nueva.Item(I)
                    If UBound(Rw) <> -1 Then Rw(0).Item(Columna) = nueva.Item(I)
                End If
            End If
        Next
        ' AcceptChanges marks the copied values as unchanged, so they do not show up as pending
        ' modifications in the DataSet.
        GridDs(GridNum).Tables(0).AcceptChanges()
    End Sub

    ''' <summary>
    ''' Builds a DataTable.Select filter from the Unique columns listed in Grid.Sel, using the
    ''' current grid row. Keys CODPED="A'1" (string) and NUMLIN=3 give "CODPED = 'A''1' AND NUMLIN =
    ''' 3" once the leading AND is handled by Quita_and.
    ''' </summary>
    Private Function Condicion_Detalle(Num_Grid As Short) As String
        Dim Num As Short
        Dim Valor_Str As String = ""
        Dim Campos_Aux() As String
        Dim Sa As String

        Dim Q_Where As String = ""
        Dim Tira As String

        Campos_Aux = Get_Campos_Coma(Grid(Num_Grid).Sel)
        Sa = ""
        If Grid(Num_Grid).CurrentCell.RowNumber <> -1 Then
            ' Sel entries start at index 1, and entry Num is read from grid column Num-1 and named
            ' after DataSet column Num-1, so Sel must list the fields in the grid's column order.
            For Num = 1 To UBound(Campos_Aux)
                If Campos_Grid(Num_Grid).Columns.IndexOf(Campos_Aux(Num)) <> -1 Then
                    If Campos_Grid(Num_Grid).Columns(Campos_Aux(Num)).Unique Then
                        ' A failed read is ignored and Valor_Str keeps the value from the previous
                        ' key, or "" for the first one.
                        Try
                            Valor_Str = CStr(Grid(Num_Grid).Item(Grid(Num_Grid).CurrentCell.RowNumber, Num - 1))
                        Catch ex As Exception

                        End Try

                        If Campos_Grid(Num_Grid).Columns(Campos_Aux(Num)).DataType.ToString = "System.String" Then
                            ' Blank string keys compare against '' and blank numeric keys against
                            ' 0, so the filter never has an empty operand.
                            If Nada(Valor_Str, False) Then Valor_Str = ""
                            Sa = Sa & " AND " & GridDs(Num_Grid).Tables(0).Columns(Num - 1).ColumnName & " = '" & Replace(Valor_Str, "'", "''") & "' "
                        Else
                            If Nada(Valor_Str, False) Then Valor_Str = "0"
                            Sa = Sa & " AND " & GridDs(Num_Grid).Tables(0).Columns(Num - 1).ColumnName & " = " & Valor_Str & " "
                        End If

                    End If
                End If
            Next
        End If
        Q_Where = Sa
        Tira = Trim(Quita_and(Q_Where))
        Condicion_Detalle = Tira
    End Function

    ''' <summary>
    ''' Joins the text box values of the master key fields with spaces, in CamposLis order, with no
    ''' trailing space.
    ''' </summary>
    Private Function Clave_Txt_Textos() As String
        Dim NumCampo As Short
        Dim Pa As String = ""

        For NumCampo = 1 To UBound(CamposLis)
            If Campos.Columns.IndexOf(CamposLis(NumCampo)) <> -1 Then
                If Campos.Columns(CamposLis(NumCampo)).Unique Then
                    Pa &= Texto(CamposLis(NumCampo)).Text() & " "
                End If
            End If
        Next
        Clave_Txt_Textos = RTrim(Pa)
    End Function

    ''' <summary>
    ''' Joins the master key values with spaces. In add mode they come from the text boxes;
    ''' otherwise they come from the current list row, using list column NumCampo-1.
    ''' </summary>
    Private Function Clave_Txt() As String
        'Deben estar delante de los demás o salta linea ok

        Dim NumCampo As Short
        Dim Pa As String = ""

        For NumCampo = 1 To UBound(CamposLis)
            If Campos.Columns.IndexOf(CamposLis(NumCampo)) <> -1 Then
                If Campos.Columns(CamposLis(NumCampo)).Unique Then
                    If Es_Alta Then
                        Pa &= Texto(CamposLis(NumCampo)).Text() & " "
                    Else
                        Pa = Pa & Lista(Lista.CurrentCell.RowNumber, NumCampo - 1) & " "
                    End If
                End If
            End If
        Next

        Clave_Txt = RTrim(Pa)
    End Function

    ''' <summary>
    ''' Joins the current grid row's key values with spaces, reading grid column NumCampo-1 for Sel
    ''' entry NumCampo.
    ''' </summary>
    Private Function Clave_Txt_Grid(Num_Grid As Short) As String
        Dim NumCampo As Short
        Dim Campos_Aux() As String
        Dim Pa As String

        Campos_Aux = Get_Campos_Coma(Grid(Num_Grid).Sel)
        Pa = ""

        For NumCampo = 1 To UBound(Campos_Aux)
            If Campos_Grid(Num_Grid).Columns.IndexOf(Campos_Aux(NumCampo)) <> -1 Then
                If Campos_Grid(Num_Grid).Columns(Campos_Aux(NumCampo)).Unique Then
                    Pa &= Grid(Num_Grid).Item(Grid(Num_Grid).CurrentCell.RowNumber, NumCampo - 1) & " "
                End If
            End If
        Next

        Clave_Txt_Grid = RTrim(Pa)
    End Function

    ''' <summary>
    ''' Joins the text box values of this grid's key columns with spaces, in Campos_Grid column
    ''' order.
    ''' </summary>
    Private Function Clave_Txt_Grid_Textos(Grid_Num As Short) As String
        Dim NumCampo As Short
        Dim Pa As String

        Pa = ""

        For NumCampo = 0 To Campos_Grid(Grid_Num).Columns.Count - 1
            If Campos_Grid(Grid_Num).Columns(NumCampo).Unique Then
                Pa &= Texto(Campos_Grid(Grid_Num).Columns(NumCampo).ColumnName).Text() & " "
            End If
        Next
        Clave_Txt_Grid_Textos = RTrim(Pa)
    End Function

    ''' <summary>
    ''' Collects the current row's values for the non-key Sel fields whose names begin with CODD,
    ''' ARTD or DESD. With Sel "CODD1,CANT,DESD1" and CODD1 not a key, the result is the CODD1 and
    ''' DESD1 cells joined by a space.
    ''' </summary>
    Private Function Datos_Linea_Grid(Num_Grid As Short) As String
        Dim NumCampo As Short
        Dim Prv As String
        Dim Campos_Aux() As String
        Dim Pa As String

        Dim Q_Clave As String = ""

        ''12-oct-206
        'BETWEEN cod_lin, can_lin
        Campos_Aux = Get_Campos_Coma(Grid(Num_Grid).Sel)
        For NumCampo = 1 To UBound(Campos_Aux)
            If Mid(Campos_Aux(NumCampo), 1, 4) = "CODD" Or Mid(Campos_Aux(NumCampo), 1, 4) = "ARTD" Or Mid(Campos_Aux(NumCampo), 1, 4) = "DESD" Then
                Q_Clave = Q_Clave & Campos_Aux(NumCampo) & ","
            End If
        Next
        ''29-dic-2017 no si pongo codenv en olacen y este no esta en grid
        Prv = ""
        For NumCampo = 1 To UBound(Campos_Aux)
            If Campos_Grid(Num_Grid).Columns.IndexOf(Campos_Aux(NumCampo)) <> -1 Then
                If Not Campos_Grid(Num_Grid).Columns(Campos_Aux(NumCampo)).Unique And Q_Clave <> "" Then
                    ' Matching against the comma list is by substring, so a column whose name is
                    ' contained in a listed name is also included.
                    If InStr(Q_Clave, Campos_Grid(Num_Grid).Columns(Campos_Aux(NumCampo)).ColumnName) > 0 Then
                        Prv = Prv & Grid(Num_Grid).Item(Grid(Num_Grid).CurrentCell.RowNumber, NumCampo - 1) & " "
                    End If
                End If
            End If
        Next

        Datos_Linea_Grid = RTrim(Prv)
    End Function

    ''' <summary>
    ''' Stops at the first failing field: an empty key (LOTARA excepted), a value rejected by
    ''' Valor_Ok, or a broken mandatory link. Messages are shown only when not suppressed and the
    ''' grid is visible.
    ''' </summary>
    Private Function Linea_ok(Num_Grid As Short) As Boolean
        ' Devueleve TRUE si todos los campos mandatory están informados
        ' Si se pasa el GridNum <> 0 , el bucle sólo afecta al grid que se pasa dejando la
        ' parte pantalla intacta --> ojo con esta opción que no está comprobada..
        Dim Texto1 As MiTextbox
        Dim Num As Short
        Dim Ind As Short
        Dim Pa As String = ""
        Dim Vienen As Boolean
        Dim Partes() As String
        Dim Partes2() As String
        Dim Campos_Aux() As String
        Dim Mensaje As String
        Dim Tiene As Boolean

        Linea_ok = True
        For Num = 0 To Campos_Grid(Num_Grid).Columns.Count - 1
            Texto1 = Texto(Campos_Grid(Num_Grid).Columns(Num).ColumnName)
            If Campos_Grid(Num_Grid).Columns.Item(Num).Unique Then
                If Texto1.Text = "" And Texto1.Nombre <> "LOTARA" Then
                    If Not No_Mensaje_Linea_Ok And Grid_Modif(Num_Grid) And Grid(Num_Grid).Visible Then Depura("##### AVISO: El campo " & Texto1.Nombre & " no puede quedarse en blanco ##### ", False) : Resalta_Msg2() : Msg2.Text = "AVISO: El campo " & Texto1.Nombre() & " no puede quedarse en blanco"
                    Linea_ok = False
                    Exit For
                End If
            End If

            If Not Valor_Ok(Texto1, Pa, IdPantalla) Then
                If Not No_Mensaje_Linea_Ok And Pa <> "" And Grid(Num_Grid).Visible Then
                    Resalta_Msg2()
                    Msg2.Text = "<< AVISO >>: " & Pa
                    Depura("AVISO: " & Pa, False)
                End If
                Linea_ok = False
                Exit For
            End If
            ''5-set-2015 tambien tiene q comprobar ch_la1
            Partes = Get_Partes(Texto1.En1()) ' Guardo en que ficheros tiene que estar
            Partes2 = Get_Partes(Texto1.En3()) ' Guardo en que ficheros tiene que estar

            For Ind = 1 To UBound(Partes)

                Tiene = True

                ' A link is checked only when one is defined and either the field has a value or a
                ' secondary definition exists.
                If Partes(Ind) <> "" And (Partes2(Ind) <> "" Or Not Nada(Texto1.Text, False)) Then


                    Depura("      Comprobando enlace: " & Texto1.Nombre & " = " & Texto1.Text & " con el fichero : " & Partes(Ind), False)

                    ' Analizo si es un ACCION:... , codigo:... o FICHERO sin :
                    If Not Enlace_Ok(Texto1, Partes(Ind), Partes2(Ind), Ind) Then
                        'Pongo la clave
                        If Texto1.Nombre = Ultimo_Txt Then
                            ' For the last field typed, the link lookup is run once more and the
                            ' check retried. A success skips the error for this link.
                            Haz_Enlazas(Texto1, True, False)
                            If Enlace_Ok(Texto1, Partes(Ind), Partes2(Ind), Ind) Then Continue For
                        End If

                        ''miro si el camp2 es obyliga o no
                        Campos_Aux = Get_Campos(Partes2(Ind))
                        If UBound(Campos_Aux) > 2 Then
                            ' A third element "NO-OBLIGA" in the secondary definition makes a
                            ' broken link acceptable.
                            If Campos_Aux(3) = "NO-OBLIGA" Then Tiene = False
                        End If

                        If Tiene Then
                            Linea_ok = False
                            If Not No_Mensaje_Linea_Ok And Grid(Num_Grid).Visible Then
                                Resalta_Msg2()
                                Mensaje = Partes(Ind)
                                ' Links written as "=..." are passed through Traduce_Enlace so the
                                ' message shows readable text, and the field's label is used when
                                ' one exists.
                                If Mid(Partes(Ind), 1, 1) = "=" Then
                                    Traduce_Enlace(Mensaje, "", "", "", 0, Texto1)
                                End If

                                If Existe_Label(Texto1.Nombre) Then
                                    Msg2.Text = "<< AVISO >>: " & MLbl(CInt(ILbl.Item("LBL" & Texto1.Nombre()))).Text & " """ & Texto1.Text & """ debe existir en : " & Mensaje
                                Else
                                    Msg2.Text = "<< AVISO >>: " & Texto1.Nombre & " """ & Texto1.Text() & """ debe existir en : " & Mensaje
                                End If
                                Depura(Msg2.Text, False)
                            End If
                            GoTo Fin_Comprobacion 'Sale en cuanto encuentra un enlace roto
                        End If

                    End If

                End If
            Next Ind
            If Not Linea_ok Then Depura("*** AVISO ***: Se rechaza la línea " & Grid(Num).Nombre, False)
        Next
Fin_Comprobacion:
        ' A valid line clears any earlier warning left in Msg2 and restores its normal style.
        If Linea_ok And InStr(Msg2.Text, "<< AVISO >>") > 0 Then
            Normal_Msg2()
            Msg2.Text = ""
        End If
    End Function

    ''' <summary>
    ''' Resets each key field of the grid to its default through Pon_Defecto, leaving non-key fields
    ''' untouched.
    ''' </summary>
    Private Sub Borra_Clave_Linea(Num_Grid As Short)
        '$ Pone a blanco los campos clave de la linea que se pasa

        Dim Numcampo As Short

        For Numcampo = 0 To Campos_Grid(Num_Grid).Columns.Count - 1
            If Campos_Grid(Num_Grid).Columns(Numcampo).Unique Then
                Pon_Defecto(Campos_Grid(Num_Grid).Columns(Numcampo).ColumnName)
            End If
        Next
    End Sub
#End Region


End Class
