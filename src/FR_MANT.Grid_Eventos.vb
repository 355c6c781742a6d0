' Event handlers for the form's grids, combo boxes, radio buttons, buttons and picture boxes, most
' of which feed shared form state and the Procesa_Acciones action runner. Grid clicks and scrolls
' send focus back to the text field last typed in when it belongs to the same grid, or else to
' that grid's "LISCTR_" field, and header clicks add the grid to Listas_Ordenadas. Entering a grid
' saves or cancels pending edits according to Estaba_En_Campo_Grid, Grid_Modif and
' Modificando_Linea, and cell changes keep Ultima_Row_Grid in step with the highlighted row. Combo
' and radio handlers either copy the chosen item into the associated text field or run the
' control's action strings.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.Shared.TableName
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.Office.Interop
Imports Microsoft.SqlServer
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Net.Smtp
Imports MailKit.Search
Imports MimeKit
Imports WinSCPnet
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.ServiceProcess
Imports System.Management
Imports System.Drawing.Printing

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Grid_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim Grid_Num As Short
        Dim Grid_Name As MiDataGrid
        Grid_Name = CType(sender, MiDataGrid)
        Grid_Num = Gi.Item(Grid_Name.Nombre)
        ' Outside U-PES-FAB, with parameter UPESFAB equal to "1", a click that follows editing a
        ' grid field saves the grids once and clears Estaba_En_Campo_Grid, so later clicks do not
        ' save again.
        If Not Pantalla = "U-PES-FAB" And Comun_Publico.Par("UPESFAB") = "1" Then
            If Estaba_En_Campo_Grid = True Then
                Estaba_En_Campo_Grid = False
                Graba_Grids("")
            End If
        End If
        '####################################################################################
        '--> ME PONGO EN EL CAMPO DEL CUADRO SI AL SALIR DEL DATA GRID ANTES ESTABA ENCIMA
        Dim En_Campo As Boolean
        En_Campo = False
        ' Focus goes back to the last typed field only if it still exists, is bound to this grid
        ' through Lis and is editable.
        If Existe_Texto(Last_Texto_Tecleado) Then
            If Texto(Last_Texto_Tecleado).Lis = Grid_Name.Nombre And Not Texto(Last_Texto_Tecleado).ReadOnly Then
                Texto(Last_Texto_Tecleado).Focus()
                En_Campo = True
            End If
        End If
        If Not En_Campo Then
            ' On TPV-TAC the DAC grid hands focus to a field through a function string instead of
            ' the usual LISCTR_ control.
            If Pantalla = "TPV-TAC" And sender.NOMBRE = "DAC" Then
                Procesa_Funcion("FUN-ENFOCA-TXT=!P-TACDEFTXT")
            Else
                Texto("LISCTR_" & sender.NOMBRE).Focus()
            End If
        End If
        '####################################################################################
        Dim Grid_Lista As MiDataGrid
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Grid_Lista = CType(sender, MiDataGrid)
            ' Only a left click on a column header, which sorts the grid, gets the handling below.
            If Grid_Lista.HitTest(e.X, e.Y).Type = MiDataGrid.HitTestType.ColumnHeader Then
                If Pantalla = "U-DOC-ENL" Or Pantalla = "U-DOP-ENL" Then
                    Boton("SELTOTEMP").Visible = False
                    Boton("QUITOTEMP").Visible = False
                End If
                ' Sorting the EXTRA list on L-EXTEDI turns off its editable fields and marking
                ' buttons. The warning appears only while AMPDAS.Act is not "N", and AMPDAS.Act is
                ' set to "N" just below, so it shows once.
                If Pantalla = "L-EXTEDI" And Grid_Lista.Nombre = "EXTRA" Then
                    If Texto("AMPDAS").Act = "N" Then
                    Else
                        MsgBox("Al ordenar la lista, se deshabilitará la modificación de datos", MsgBoxStyle.SystemModal)
                    End If
                    Texto("AMPDAS").ReadOnly = True
                    Texto("AMPDAS").Act = "N"
                    Texto("JUSDAS").ReadOnly = True
                    Texto("JUSDAS").Act = "N"
                    Texto("PUNDAS").ReadOnly = True
                    Texto("PUNDAS").Act = "N"
                    Boton("PUNTTOT").Enabled = False
                    Boton("PUNTTOT").Act = "N"
                    Boton("DESPUNTEA").Enabled = False
                    Boton("DESPUNTEA").Act = "N"
                    Boton("PUNTEA").Enabled = False
                    Boton("PUNTEA").Act = "N"
                End If
                ' Listas_Ordenadas holds names that each end with a comma, and the leading comma
                ' keeps names from matching inside others. For example, with "A," and grid B the
                ' code searches ",A," for ",B,", finds nothing and stores "A,B,". A second sort of
                ' B finds it and adds nothing.
                If InStr("," & Listas_Ordenadas, "," & Grid_Lista.Nombre & ",") = 0 Then Listas_Ordenadas = Listas_Ordenadas & Grid_Lista.Nombre & ","
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the grid's current row to the scrollbar value. On the CPC label screens it targets the
    ''' CPC grid and first sets CAMBIATAB to "N".
    ''' </summary>
    Private Sub VerticalScroll_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2" Or Pantalla = "U-ETI-CPC3" Or Pantalla = "U-ETI-CPC4" Then
            Texto("CAMBIATAB").Text = "N"
            Grid(Gi("CPC")).CurrentRowIndex = sender.Value
        Else
            Lista.CurrentRowIndex = sender.Value
        End If
    End Sub

    ''' <summary>
    ''' Applies the same refocus rule as Grid_MouseDown but never saves pending edits.
    ''' </summary>
    Protected Sub Grid_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        Dim En_Campo As Boolean
        '####################################################################################
        '--> ME PONGO EN EL CAMPO DEL CUADRO SI AL SALIR DEL DATA GRID ANTES ESTABA ENCIMA
        En_Campo = False
        If Existe_Texto(Last_Texto_Tecleado) Then
            If Texto(Last_Texto_Tecleado).Lis = sender.Nombre And Not Texto(Last_Texto_Tecleado).ReadOnly Then
                Texto(Last_Texto_Tecleado).Focus()
                En_Campo = True
            End If
        End If
        If Not En_Campo Then
            If Pantalla = "TPV-TAC" And sender.NOMBRE = "DAC" Then
                Procesa_Funcion("FUN-ENFOCA-TXT=!P-TACDEFTXT")
            Else
                Texto("LISCTR_" & sender.nombre).focus()
            End If
        End If

    End Sub

    Private Sub Grid_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Grid_Num As Short
        Dim Grid_Name As MiDataGrid
        Dim Sale_Detalle As Boolean
        Grid_Name = CType(sender, MiDataGrid)
        Grid_Num = Gi.Item(Grid_Name.Nombre)
        ' On U-PES-FAB with UPESFAB equal to "1", entering a grid always drops the pending detail
        ' edit.
        If Pantalla = "U-PES-FAB" And Comun_Publico.Par("UPESFAB") = "1" Then
            Cancela_Detalle(Grid_Num, "")
        Else
            If Estaba_En_Campo_Grid Then
                Estaba_En_Campo_Grid = False
                ' After leaving a grid field, the grids are saved only when there is no list or
                ' when a modify or add is in progress.
                If Hay_Lista = False Or (Es_Modi = True Or Es_Alta = True) Then
                    Graba_Grids("")
                End If
            Else
                If Grid_Modif(Grid_Num) = True Then
                    If Modificando_Linea Then
                        ' A line being edited in a modified grid is saved on entry, and a failed
                        ' save discards the edit.
                        Sale_Detalle = Graba_Detalle(Grid_Num, True, True)
                        If Sale_Detalle = False Then Cancela_Detalle(Grid_Num, "")
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Marca_Fila(ByVal Grid_Num As Short)
        ' A CurrentRowIndex of -1 means there is no current row, so nothing is recorded or
        ' selected.
        If Grid(Grid_Num).CurrentRowIndex <> -1 Then
            Ultima_Row_Grid(Grid_Num) = Grid(Grid_Num).CurrentRowIndex
            Grid(Grid_Num).Select(Ultima_Row_Grid(Grid_Num))
        End If
    End Sub

    Private Sub Grid_BeginEdit(ByVal sender As Object, ByVal e As EventArgs)
        ' Puts the caret at the start of the edited text.
        sender.SelectionStart = 0
    End Sub

    Private Sub Grid_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Grid_Num As Short
        Dim Acc As String
        Dim Grid_Name As MiDataGrid
        Grid_Name = CType(sender, MiDataGrid)
        Grid_Num = Gi.Item(Grid_Name.Nombre)
        ' The previous row is unselected only if it is still inside the table. With 5 rows, an old
        ' index of 5 is skipped. Any error from UnSelect is ignored.
        If Ultima_Row_Grid(Grid_Num) > GridDs(Grid_Num).Tables(0).Rows.Count - 1 Then
        Else
            Try
                Grid(Grid_Num).UnSelect(Ultima_Row_Grid(Grid_Num))
            Catch ex As Exception
            End Try
        End If
        ' The current row becomes the new Ultima_Row_Grid and is highlighted.
        Ultima_Row_Grid(Grid_Num) = Grid(Grid_Num).CurrentRowIndex
        Grid(Grid_Num).Select(Ultima_Row_Grid(Grid_Num))
        ' The new row is opened for editing unless a line is being created or Grid_Insert is set
        ' for this grid.
        If Creando_Nueva_linea = False Then
            If Grid_Insert(Grid_Num) = False Then Edita_linea(Grid_Num)
        End If
        Acc = Grid_Name.Acc
        If Not (Acc = "") Then
            Procesa_Acciones(Acc)
        End If
        ' The "Línea n de total" status is left alone while a warning or a "debe existir en"
        ' message is showing. Otherwise it updates unless the row is 0 and also the last row. With
        ' 3 rows at row 0, 0 differs from 2, so it shows "Línea 1 de 3". With a single row it does
        ' not update.
        If InStr(Msg2.Text, "<< AVISO >>") = 0 Then
            If Ultima_Row_Grid(Grid_Num) <> 0 Then
                If InStr(Msg2.Text, " debe existir en : ") = 0 Then
                    Normal_Msg2()
                    Msg2.Text = "### " & Grid(Grid_Num).Nombre & " ### Línea " & CStr(Grid(Grid_Num).CurrentRowIndex + 1) & " de " & GridDs(Grid_Num).Tables(0).Rows.Count
                End If
            ElseIf Not Grid(Grid_Num).CurrentRowIndex = GridDs(Grid_Num).Tables(0).Rows.Count - 1 Then
                If InStr(Msg2.Text, " debe existir en : ") = 0 Then
                    Normal_Msg2()
                    Msg2.Text = "### " & Grid(Grid_Num).Nombre & " ### Línea " & CStr(Grid(Grid_Num).CurrentRowIndex + 1) & " de " & GridDs(Grid_Num).Tables(0).Rows.Count
                End If
            End If
        End If
        Registro_Grid(Grid_Num)
    End Sub

    ''' <summary>
    ''' On Enter, copies the combo's selected item into its associated text field unless that field
    ''' is read only. For an item containing ";" only element 1 of the Get_Campos_PuntiComa split is
    ''' copied.
    ''' </summary>
    Private Sub ComboBoxKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim Txt As String
        If e.KeyValue = System.Windows.Forms.Keys.Enter Then
            If Texto(MCom(ICom.Item(sender.NAME)).TextoAsoc).ReadOnly = True Then
            Else
                If InStr(MCom(ICom.Item(sender.NAME)).SelectedItem, ";") > 0 Then
                    Txt = Get_Campos_PuntiComa(MCom(ICom.Item(sender.NAME)).SelectedItem)(1)
                Else
                    Txt = MCom(ICom.Item(sender.NAME)).SelectedItem
                End If
                Texto(MCom(ICom.Item(sender.NAME)).TextoAsoc).Text = Txt
                Texto(MCom(ICom.Item(sender.NAME)).TextoAsoc).Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same copy as ComboBoxKeyDown, done as soon as the user commits a selection.
    ''' </summary>
    Private Sub ComboBoxSelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Txt As String
        If Texto(MCom(ICom.Item(sender.NAME)).TextoAsoc).ReadOnly = True Then
        Else
            If InStr(MCom(ICom.Item(sender.NAME)).SelectedItem, ";") > 0 Then
                Txt = Get_Campos_PuntiComa(MCom(ICom.Item(sender.NAME)).SelectedItem)(1)
            Else
                Txt = MCom(ICom.Item(sender.NAME)).SelectedItem
            End If
            Texto(MCom(ICom.Item(sender.NAME)).TextoAsoc).Text = Txt
            Texto(MCom(ICom.Item(sender.NAME)).TextoAsoc).Focus()
        End If
    End Sub

    Private Sub RadioChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Acc As String
        Dim Grid_RadioButton As MiRadioButton
        Grid_RadioButton = CType(sender, MiRadioButton)
        ' Changes made while actions are running are ignored, so actions that toggle radios do not
        ' set off more actions.
        If Procesando_Acciones Then
        Else
            If Grid_RadioButton.Checked Then
                Acc = Grid_RadioButton.Act
                ' Checking runs the Act string and unchecking runs the Des string. When Nada
                ' reports the string as empty, nothing runs. Actualizando_Cuadro stays True only
                ' while the actions run.
                If Nada(Acc, False) Then
                Else
                    Actualizando_Cuadro = True
                    Procesa_Acciones(Acc)
                    Actualizando_Cuadro = False
                End If
            Else
                Acc = Grid_RadioButton.Des
                If Nada(Acc, False) Then
                Else
                    Actualizando_Cuadro = True
                    Procesa_Acciones(Acc)
                    Actualizando_Cuadro = False
                End If
            End If
        End If
    End Sub

    Private Sub Boton_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Grid_MiButton As MiButton
        Grid_MiButton = CType(sender, MiButton)
        Permite_ActivaTab_Teclado = True
        ' For Invidente users the help line holds only Def. Otherwise it is prefixed with Nombre
        ' and Enl. The text is also kept in Mensaje_Ayuda.
        If Invidente Then
            Msg1.Text = Grid_MiButton.Def
        Else
            Msg1.Text = Grid_MiButton.Nombre & ":" & Grid_MiButton.Enl & "." & Grid_MiButton.Def
        End If
        Mensaje_Ayuda = Msg1.Text
        iMensaje_Ayuda = 1
    End Sub

    Private Sub Boton_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub Boton_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub Boton_BackcolorChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub PictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Acc As String
        ' Runs the Acc string of the Boton entry whose name matches the clicked picture box.
        Acc = Boton(sender.NAME).Acc
        Procesa_Acciones(Acc)
    End Sub

End Class
