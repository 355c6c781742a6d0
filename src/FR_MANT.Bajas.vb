Option Strict Off
Option Explicit On

Imports Microsoft.PointOfService
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports WinSCP
Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Windows.Forms
Imports CrystalDecisions.Web
Imports CrystalDecisions.Web.Properties
Imports System.Windows.Forms
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Math
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports Braletro.Herramientas_BD

Partial Public Class FR_MANT
	Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Deletes the current record of the maintenance screen together with its editable detail
    ''' grids, deletes single grid lines, saves the current record, and moves a grid's selection up
    ''' one line. Bajas checks clock-in and permissions and asks for confirmation. It then runs the
    ''' button and AIBFRM actions and has Bajas_Grid_Todo delete every stored line of each eligible
    ''' grid, stopping at the first line that fails. After that it deletes the header through
    ''' Datos.Borra, removes the row from the list, and runs the AFBFRM and AACFRM actions.
    ''' Graba_Datos validates the fields, runs the AAGFRM actions, saves the grids and then the
    ''' header through Datos.Graba, and afterwards either steps through save phases, restarts add
    ''' mode, or copies the saved values into the list row. Grabando_Datos, Borrando_Grid and
    ''' Borrando_Linea_Grid are raised while their method works and lowered again on every return
    ''' path.
    ''' </summary>
    Private Sub Bajas(ByVal WaccBot As String, ByVal Vacio_Docu As Boolean, ByVal NoPregunta As Boolean)
        Dim W, Wlin As Short
        Dim RESP As Short
        Dim Wacc, Wfic As String
        Dim Where_Proceso, Where_No_Proceso As String
        Dim Ha_Fallado_Linea, Borrado_Ok As Boolean

        ' The clock-in check applies only when Empresa("IXNERIO") is True. A user who has not
        ' clocked in is stopped before any permission check runs.
        If Empresa("IXNERIO") Then
            If Fichado_Inicio() = False Then
                MsgBox("Usuario " & Glo_Usu & ". Debe fichar inicio jornada. Operación cancelada.")
                Exit Sub
            End If
        End If

        ' Condicion_Clave fills both filters later. When Where_Proceso comes back empty, the list
        ' row at the current cell is removed instead of a filtered match.
        Where_Proceso = ""
        Where_No_Proceso = ""
        ' A read-only user may delete only when the screen name is found in Pantallas_Baj. InStr
        ' makes this a substring test. Vacio_Docu True skips this check and the next one.
        If Permiso_Solo_Consultas Then
            If InStr(Pantallas_Baj, Pantalla) = 0 And Vacio_Docu = False Then
                MsgBox("El usuario " & Glo_Usu & " no tiene activada esta opción", MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If
        ' When Pantallas_NoBaj is not empty, the screen name must be found in it, or the delete is
        ' refused.
        If Pantallas_NoBaj <> "" Then
            If InStr(Pantallas_NoBaj, Pantalla) = 0 And Vacio_Docu = False Then
                MsgBox("El usuario " & Glo_Usu & " no tiene activada esta opción", MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If

        ' For a non-admin limited to their own documents, each of the USU and EMP fields is
        ' compared with the user name. A field the screen does not have is not checked.
        If Permiso_Solo_Mis_Documentos And Glo_EsAdmin = False Then
            If Existe_Texto("USU" & Fic) Then
                If Texto("USU" & Fic).Text <> Glo_Usu And Texto("USU" & Fic).Text <> Glo_Usu Then
                    MsgBox("Sólo puede eliminar sus " & Fi2Frm, MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical)
                    Exit Sub
                End If
            End If
            If Existe_Texto("EMP" & Fic) Then
                If Texto("EMP" & Fic).Text <> Glo_Usu And Texto("EMP" & Fic).Text <> Glo_Usu Then
                    MsgBox("Sólo puede eliminar sus " & Fi2Frm, MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical)
                    Exit Sub
                End If
            End If
        End If

        ' The time is stamped before the confirmation, so it is also set when the user answers No.
        Cuando_Ha_Borrado = Date.Now

        If Vacio_Docu = False Then Titulo_Pantalla("Bajas")
        Llena_Campos()
        ' NoPregunta counts as a Yes. DefaultButton2 makes No the default answer of the prompt.
        If NoPregunta Then
            RESP = vbYes
        Else
            RESP = MsgBox("¿Desea eliminar " & Fi1Frm & " " & Clave_Txt() & " ?", MsgBoxStyle.SystemModal Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo)
        End If
        If RESP = vbYes Then
            Rarena()
            ' The button's own actions run before the form's AIBFRM actions, and both run before
            ' any grid line or header row is deleted.
            If WaccBot <> "" Then Call Procesa_Acciones(WaccBot)
            Wacc = Cadena(Fila_Frm(0).Item("AIBFRM"))
            If Wacc <> "" Then
                Depura("     #### PROCESA ACCIONES ANTES DE BORRAR UN REGISTRO AIBFRM ####", False)
                Call Procesa_Acciones(Wacc)
            End If
            ' Permite_Insertar_Linea stays False while the grids are emptied. Each outcome branch
            ' below sets it back to True.
            Permite_Insertar_Linea = False
            ' Only editable grids whose Bor is not "N" are emptied, in order from 1 to Tot_Grids.
            ' A failed line stops the loop, so later grids are not touched and lines already
            ' deleted from earlier grids are not restored here.
            For W = 1 To Tot_Grids
                If Grid_Editable(W) And Grid(W).Bor <> "N" Then
                    Actualiza_Grid(W, True, "", True)
                    Call Bajas_Grid_Todo(W, Ha_Fallado_Linea)
                    If Ha_Fallado_Linea Then Exit For
                End If
            Next W
            ' If a grid line failed, the header row is kept. Focus returns to the list when the
            ' first tab is active.
            If Ha_Fallado_Linea Then
                Rnormal()
                MsgBox("No se borrará " & Fi1Frm & " " & Clave_Txt(), MsgBoxStyle.SystemModal)
                Permite_Insertar_Linea = True
                If Tab_Act() = 0 Then
                    Texto("LISCTR").Focus()
                    Lista.Select(Lista.CurrentRowIndex)
                End If
                Exit Sub
            End If
            ' The header delete is logged through Controla whether or not it succeeded.
            Call Datos.Borra(Fic, Campos, Cnn, Clv.Tables(Fic), Borrado_Ok, Fic_Logicos)
            Controla("Borra " & Pantalla & ". Registro : " & Clave_Txt_Textos())
            If Borrado_Ok Then
                Wacc = Cadena(Fila_Frm(0).Item("AFBFRM"))
                If Wacc <> "" Then
                    Depura("     #### PROCESA ACCIONES DESPUES DE BORRAR UN REGISTRO AFBFRM ####", False)
                    Call Procesa_Acciones(Wacc)
                End If
                Permite_Insertar_Linea = True
                ' In add mode the deleted record has no list row to remove. Otherwise the first
                ' row matching Where_Proceso is removed, and when no row matches, the list is left
                ' unchanged.
                If Es_Alta = False Then
                    Call Condicion_Clave(False, Where_Proceso, Where_No_Proceso, "", True)
                    If Where_Proceso = "" Then
                        ListaDs.Tables(0).Rows.Remove(ListaDs.Tables(0).Rows(Lista.CurrentCell.RowNumber))
                    Else
                        Dim ArrFilFrm() As DataRow
                        ArrFilFrm = ListaDs.Tables(0).Select(Where_Proceso)
                        If UBound(ArrFilFrm) <> -1 Then
                            ListaDs.Tables(0).Rows.Remove(ArrFilFrm(0))
                        End If
                    End If
                    Lista.Refresh()
                    Registro()

                    ' Copy_Dt_Mk runs and focus returns to the list only while the list still has
                    ' rows.
                    If ListaDs.Tables(0).Rows.Count > 0 Then
                        Call Copy_Dt_Mk(True, True)
                        If Tab_Act() = 0 Then
                            Texto("LISCTR").Focus()
                            Lista.Select(Lista.CurrentRowIndex)
                        End If
                    End If

                    Call Titulo_Pantalla("Consultar")
                End If
                ' AACFRM actions follow every successful delete, including one made in add mode.
                Wacc = Cadena(Fila_Frm(0).Item("AACFRM"))
                If Wacc <> "" Then
                    Depura("     #### PROCESA ACCIONES AL ACTUALIZAR LA LISTA AACFRM ####", False)
                    Call Procesa_Acciones(Wacc)
                End If
            Else
                Permite_Insertar_Linea = True
                MsgBox("No se pudo borrar " & Fi1Frm & " " & Clave_Txt_Textos(), MsgBoxStyle.SystemModal)
            End If
            Call Rnormal()
        End If
    End Sub
    ''' <summary>
    ''' Deletes every stored line of one grid, one database call per line. Ha_Fallado_Linea tells
    ''' the caller that a line could not be deleted.
    ''' </summary>
    Private Sub Bajas_Grid_Todo(ByVal GridNum As Short, ByRef Ha_Fallado_Linea As Boolean)
        Dim Wfic As String
        Dim Wacc As String
        Dim Campos_Arr_Aux, Campos_Grid_Arr_Aux As DataTable
        Dim Actualiza_Lin, Actualiza_Col, WleerColekuak As Boolean
        Dim Borrado_Ok As Boolean
        Dim X, Y As Short
        Dim WsqlTotal As String
        Dim Fila As DataRow

        Borrando_Grid = True
        Ha_Fallado_Linea = False
        Wfic = Grid(GridNum).Fic
        ' A grid with no table clears Borrando_Grid and returns with Ha_Fallado_Linea still False,
        ' which counts as success.
        If GridDs(GridNum).Tables.Count = 0 Then Borrando_Grid = False : Exit Sub
        If GridDs(GridNum).Tables(0).Rows.Count <> 0 Then
            Grid(GridNum).CurrentRowIndex = 0
        End If
        For Each Fila In GridDs(GridNum).Tables(0).Rows
            ' Each line is copied into a one-row clone of the grid table, so Datos.Borra gets the
            ' grid's column layout holding only that line.
            Campos_Grid_Arr_Aux = GridDs(GridNum).Tables(0).Clone
            Campos_Grid_Arr_Aux.Rows.Add(Campos_Grid_Arr_Aux.NewRow)

            For X = 0 To GridDs(GridNum).Tables(0).Columns.Count - 1
                Campos_Grid_Arr_Aux.Rows(0).Item(X) = Fila.Item(X)
            Next X

            ' A line in the Added state was never stored, so it gets no database delete and stays
            ' in the table.
            If Fila.RowState <> DataRowState.Added Then

                Call Datos.Borra(Wfic, Campos_Grid_Arr_Aux, Cnn, Clv.Tables(Wfic), Borrado_Ok, Fic_Logicos)

                If Borrado_Ok Then
                    ' Delete only marks a stored row as Deleted and leaves it in Rows, so the For
                    ' Each keeps iterating over an unchanged collection.
                    Fila.Delete()
                    Wacc = Grid(GridNum).Acm
                    If Wacc <> "" Then
                        Call Procesa_Acciones(Wacc)
                        ' ACTLIN functions run when Acm holds ACTLIN-DCT or ACTLIN-DPT, or any
                        ' ACTLIN- entry when SqlServer is False. They get the deleted line's copy
                        ' and an empty clone of Campos_Grid.
                        If InStr(Wacc, "ACTLIN-DCT") > 0 Or InStr(Wacc, "ACTLIN-DPT") > 0 Or (InStr(Wacc, "ACTLIN-") > 0 And SqlServer = False) Then
                            Campos_Arr_Aux = Campos_Grid(GridNum).Clone
                            Call Procesa_Funciones_ActLin(Wacc, Campos_Grid_Arr_Aux, Campos_Arr_Aux, GridNum)
                        End If
                    End If
                Else
                    ' The first failure ends the loop. Lines deleted before it stay marked
                    ' Deleted.
                    Ha_Fallado_Linea = True
                    MsgBox("Se interrumpió el borrado de " & Grid(GridNum).Nombre, MsgBoxStyle.SystemModal)
                    Exit For
                End If
            End If

        Next Fila
        Borrando_Grid = False
    End Sub
    ''' <summary>
    ''' Deletes the current line of the named grid. Automatico skips the permission and password
    ''' checks and the confirmation, but not Grid_Borrable.
    ''' </summary>
    Private Sub Bajas_Grid_Linea(ByVal NomGrid As String, ByVal Automatico As Boolean)
        Dim GridNum As Short
        Dim RESP As Short
        Dim Campos_Grid_Arr_Aux As DataTable
        Dim Acabar, Borrado_Ok As Boolean
        Dim Condicion, VDefect, Wfic As String
        Dim Wacc As String
        Dim ArrFilFrm() As DataRow

        ' The flag is cleared first, so an empty name, an empty grid or a disabled HER-GRA button
        ' returns with nothing changed.
        Borrando_Linea_Grid = False
        If Nada(NomGrid, False) Then Exit Sub
        GridNum = Gi(NomGrid)
        If GridDs(GridNum).Tables(0).Rows.Count = 0 Then Exit Sub

        'MODIFICACION PARA OCULTAR BOTON GRABAR LINEA CUANDO SE ESTA BORRANDO UNA LINEA CON BOTON INVISIBLE
        If Existe_Boton("HER-GRA") Then
            If Boton("HER-GRA").Enabled = False Then Exit Sub
        End If

        Borrando_Linea_Grid = True

        Llena_Campos_Detalle(GridNum)

        Wfic = Grid(GridNum).Fic
        Acabar = False

        ' A grid that is not deletable refuses even automatic deletes. A manual delete also needs
        ' Ins other than "N" and an editable grid. A Pa2 password other than "" or "*" must be
        ' typed, unless a development flag is set. A wrong password leaves RESP at No without a
        ' message.
        If Grid_Borrable(GridNum) = False Then
            MsgBox("No está permitido borrar líneas de " & NomGrid, MsgBoxStyle.SystemModal)
            RESP = vbNo
        ElseIf Not Automatico Then
            If Grid(GridNum).Ins = "N" Or Grid_Editable(GridNum) = False Then
                MsgBox("No está permitido borrar líneas de " & NomGrid, MsgBoxStyle.SystemModal)
                RESP = vbNo
            Else
                RESP = vbNo
                VDefect = Grid(GridNum).Pa2
                If VDefect <> "" And VDefect <> "*" Then
                    If InputBox("Introduzca el password " & NomGrid, "Eliminar línea de " & NomGrid) = VDefect Or Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                        VDefect = ""
                    End If
                End If
                If VDefect = "" Then
                    ' A grid with no table asks without key text. Screen U-PES-FAB asks through
                    ' FUN-PIDE-DATOS and accepts only "S", and on Yes a line still being inserted
                    ' is cancelled first.
                    If Wfic = "" Then
                        RESP = MsgBox("¿Desea eliminar línea actual de " & NomGrid & " ?" & vbNewLine & vbNewLine & Datos_Linea_Grid(GridNum), MsgBoxStyle.SystemModal Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo)
                    ElseIf Pantalla = "U-PES-FAB" Then
                        Dim xResp As String
                        xResp = Procesa_Funcion("(FUN-PIDE-DATOS=TPV-TAC-SN|(FUN-ASIGNACION=TITULO|ELIMINAR LÍNEA)(FUN-ASIGNACION=MENSAJE|¿Eliminar línea " & NomGrid & ": " & Clave_Txt_Grid(GridNum) & " ?" & vbNewLine & vbNewLine & Datos_Linea_Grid(GridNum) & ")||)")
                        If xResp = "S" Then
                            RESP = vbYes
                            If Grid_Insert(GridNum) Then
                                Call Cancela_Detalle(GridNum, "")
                            End If
                        Else
                            RESP = vbNo
                        End If
                    Else
                        RESP = MsgBox("¿Desea eliminar línea " & NomGrid & ": " & Clave_Txt_Grid(GridNum) & " ?" & vbNewLine & vbNewLine & Datos_Linea_Grid(GridNum), MsgBoxStyle.SystemModal Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo)
                    End If
                End If
            End If
        Else
            RESP = vbYes
        End If

        If RESP = vbYes Then
            ' A line still being inserted is not stored, so it is only cancelled. A grid with no
            ' table counts as deleted without a database call.
            If Grid_Insert(GridNum) = False Then
                If Wfic = "" Then
                    Borrado_Ok = True
                Else
                    Call Datos.Borra(Wfic, Campos_Grid(GridNum), Cnn, Clv.Tables(Wfic), Borrado_Ok, Fic_Logicos)
                End If
                If Borrado_Ok Then
                    ' Condicion_Detalle picks the row to remove. When it is empty, the row at the
                    ' current cell is used. Otherwise the first match is removed, and no match
                    ' leaves the table as it is.
                    Condicion = Condicion_Detalle(GridNum)
                    If Condicion = "" Then
                        GridDs(GridNum).Tables(0).Rows.Remove(GridDs(GridNum).Tables(0).Rows(Grid(GridNum).CurrentCell.RowNumber))
                    Else
                        ArrFilFrm = GridDs(GridNum).Tables(0).Select(Condicion)
                        If UBound(ArrFilFrm) <> -1 Then
                            GridDs(GridNum).Tables(0).Rows.Remove(ArrFilFrm(0))
                        End If
                    End If

                    Grid(GridNum).Refresh()
                    ' When the last line is removed, focus goes to the grid's first field.
                    ' Otherwise the LISCTR_ control takes focus and the current row is selected
                    ' again.
                    If GridDs(GridNum).Tables(0).Rows.Count = 0 Then Acabar = True
                    Call Edita_linea(GridNum)
                    Wacc = Grid(GridNum).Acm
                    If Wacc <> "" Then
                        Call Procesa_Acciones(Wacc)
                        ' The ACTLIN rule is the same as in Bajas_Grid_Todo. Here it gets the
                        ' current Campos_Grid and a clone of it.
                        If InStr(Wacc, "ACTLIN-DCT") > 0 Or InStr(Wacc, "ACTLIN-DPT") > 0 Or (InStr(Wacc, "ACTLIN-") > 0 And SqlServer = False) Then
                            Campos_Grid_Arr_Aux = Campos_Grid(GridNum).Clone
                            Call Procesa_Funciones_ActLin(Wacc, Campos_Grid(GridNum), Campos_Grid_Arr_Aux, GridNum)
                        End If
                    End If
                    ' Aac actions run after the Acm actions, on every successful line delete.
                    Wacc = Grid(GridNum).Aac
                    If Wacc <> "" Then Call Procesa_Acciones(Wacc)
                    If Acabar Then
                        Call Activa_Primer_Campo_Grid(GridNum)
                    Else
                        Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
                        Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
                    End If
                End If
            Else
                Call Cancela_Detalle(GridNum, "")
            End If
        Else
            ' When the delete is declined, only focus is restored. The row is reselected only when
            ' the grid has a current row.
            Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
            If Grid(GridNum).CurrentRowIndex > -1 Then Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
        End If
        Borrando_Linea_Grid = False
    End Sub
    ''' <summary>
    ''' Returns True once the header row is saved. A save that moves on to another phase also
    ''' returns True, but it stops before the post-save steps.
    ''' </summary>
    Private Function Graba_Datos(ByVal Wacc As String) As Boolean
        Dim W, X As Short
        Dim Ok, WHazSusti As Boolean
        Dim Wpro_msg As String
        Dim WLogica As String

        Graba_Datos = False
        Grabando_Datos = True
        ' When the control at Ind_Gra is disabled, nothing is saved and False is returned.
        If Controls(Ind_Gra).Enabled = False Then
            Grabando_Datos = False
            Exit Function
        End If
        ' DoEvents lets the messages caused by the focus change be processed before the fields are
        ' validated.
        Me.Focus()
        System.Windows.Forms.Application.DoEvents()

        If Campos_Ok(True) = False Then
            If Ultimo_Txt <> "" Then Texto(Ultimo_Txt).Focus()
            Grabando_Datos = False
            Exit Function
        End If

        No_Mensaje_Linea_Ok = True
        Wpro_msg = Cadena(Fila_Frm(0).Item("AAGFRM"))
        If Wpro_msg <> "" Then
            Depura("AAGFRM:" & Wpro_msg, False)
            Call Procesa_Acciones(Wpro_msg)
        End If
        No_Mensaje_Linea_Ok = False

        ' AAGFRM actions can cancel the save through Cancela_Accion or Cancela_Bot. Each flag is
        ' reset before False is returned.
        If Cancela_Accion Then
            Cancela_Accion = False
            Graba_Datos = False
            Grabando_Datos = False
            Exit Function
        End If
        If Cancela_Bot Then
            Cancela_Bot = False
            Graba_Datos = False
            Grabando_Datos = False
            Exit Function
        End If

        ' The fields are checked a second time only when AAGFRM actions ran.
        If Wpro_msg <> "" Then
            If Campos_Ok(True) = False Then
                Grabando_Datos = False
                Exit Function
            End If
        End If
        ' WLogica is "A" only in add mode while HER-GRA is at phase 1. For example, an add at
        ' phase 2 saves with "S".
        If Fas_Bot(IBot("HER-GRA")) = 1 Then
            If Es_Alta Then
                WLogica = "A"
            Else
                WLogica = "S"
            End If
        Else
            WLogica = "S"
        End If
        No_Mensaje_Linea_Ok = True

        Depura("Graba_Grids en Graba", False)
        ' The grids are saved before the header. Each grid's selection then goes back to
        ' Ultima_Row_Grid when both that value and CurrentRowIndex are other than -1.
        Call Graba_Grids("")
        Llena_Campos()
        No_Mensaje_Linea_Ok = False
        For W = 1 To Tot_Grids
            With Grid(W)
                If Not Ultima_Row_Grid(W) = -1 And Not Grid(W).CurrentRowIndex = -1 Then
                    Grid(W).Select(Ultima_Row_Grid(W))
                End If
            End With
        Next W

        WHazSusti = False
        ' On U-CFG, Haz_Susti_Tablas is switched off only for the Datos.Graba call and restored
        ' right after it.
        If Pantalla = "U-CFG" Then
            WHazSusti = Haz_Susti_Tablas
            Haz_Susti_Tablas = False
        End If

        Call Datos.Graba(Fic, Campos.Rows(0), WLogica, Cnn, Ok, "", "", Fic_Logicos, "", "")

        If Pantalla = "U-CFG" Then Haz_Susti_Tablas = WHazSusti

        'CODIGO PARA GRABAR EL CAMPO RTF SI LO HUBIERA
        If CampoRtf <> "" Then
            Dim WsqlTotal As String
            WsqlTotal = "UPDATE " & Fic & " SET " & CampoRtf & " = '" & Replace(MiRtf.Rtf, "'", "''") & "' WHERE " & Datos.Condicion_Fic(Fic, Campos, Clv.Tables(Fic))
            Call Datos.Sql(WsqlTotal, "", False, True)
        End If

        ' A failed add whose key already exists focuses the last key field and reports a
        ' duplicate. Any other failure shows the generic warning.
        If Ok = False Then
            If Ok = False And WLogica = "A" Then
                If Existe_Clave() Then
                    MTxt(ITxt(Ultimo_Campo_Clave)).Focus()
                    Resalta_Msg2()
                    Msg2.Text = "*** " & Fi1Frm & " " & Clave_Txt_Textos() & " ya existente ***"
                    Grabando_Datos = False
                    Exit Function
                End If
            End If
            Graba_Datos = False
            Resalta_Msg2()
            Msg2.Text = "<< AVISO >> *** " & Fi1Frm & " " & Clave_Txt_Textos() & " no se pudo grabar ***"
            If Ultimo_Txt <> "" Then Texto(Ultimo_Txt).Focus()
            Grabando_Datos = False
            ' In edit mode, when Fic is found in the comma list (a substring test), the edit is
            ' cancelled, the document is unlocked with its series, and FUN-REFRES-DAT runs.
            If Es_Modi = True Then
                If InStr("CRC,CPC,CAC,CFC,CRP,CPP,CAP,CFP", Fic) > 0 Then
                    Cancelar()
                    Call DesBloquea_Doc(Fic, Texto("DOC" & Fic).Text, Texto("TIP" & Fic).Text, Texto("NUM" & Fic).Text, Glo_Usu, False, TextoText("SER" & Fic)) '20.03.2018 añadido el campo serie
                    Call Procesa_Funcion("(FUN-REFRES-DAT=)")
                End If
            End If
            Exit Function
        Else
            If Es_Alta Then
                Call Controla("Graba (altas) " & Pantalla & ". Registro : " & Clave_Txt_Textos())
            Else
                Call Controla("Graba (modif) " & Pantalla & ". Registro : " & Clave_Txt_Textos())
            End If
            Graba_Datos = True
            ' In a phased add, the value returned by the actions decides the next step. Anything
            ' other than FIN-FASES raises the HER-GRA phase, for example from 1 to 2, and returns
            ' while add mode stays open. FIN-FASES resets the phase to 1.
            If Es_Alta = True And InStr(Wacc, "SI-ES-FASE") > 0 Then
                Wacc = Procesa_Acciones(Wacc)
                If Cancela_Bot Then
                    Depura("Cancela_Bot en Graba", False)
                    Cancela_Bot = False
                    Graba_Datos = False
                    Grabando_Datos = False
                    Exit Function
                End If
                If Wacc <> "FIN-FASES" And Wacc <> "(FIN-FASES)" Then
                    Fas_Bot(IBot("HER-GRA")) = 1 + Fas_Bot(IBot("HER-GRA"))
                    Depura("Una fase más HER-GRA: " & Fas_Bot(IBot("HER-GRA")), False)
                    Grabando_Datos = False
                    Exit Function
                Else
                    Fas_Bot(IBot("HER-GRA")) = 1
                End If
            ElseIf Wacc <> "" Then
                Depura("      GRABA_DATOS ---> Acciones de llamada : " & Wacc, False)
                Call Procesa_Acciones(Wacc)
            End If
            Call Quita_Campos_Modi()
            ' ADGFRM actions that set Saliendo end the method before the title, the grids and the
            ' form are updated.
            Wpro_msg = Cadena(Fila_Frm(0).Item("ADGFRM"))
            If Wpro_msg <> "" Then
                Depura("      ADGFRM:" & Wpro_msg, False)
                Call Procesa_Acciones(Wpro_msg)
                If Saliendo Then
                    Grabando_Datos = False
                    Exit Function
                End If
            End If
            Call Titulo_Pantalla("")
            ' The grids are saved a second time here, after the header has been stored.
            Call Graba_Grids("")
            Datos_ant = True
            ' AFAFRM actions that end add mode stop the method. Unless Enviando is set, the form
            ' is then reset for the next new record and the AIAFRM actions run.
            If Es_Alta Then
                Wacc = Cadena(Fila_Frm(0).Item("AFAFRM"))
                If Wacc <> "" Then
                    Depura("     #### PROCESA ACCIONES AL FINALIZAR UN ALTA AFAFRM ####", False)
                    Call Procesa_Acciones(Wacc)
                    If Not Es_Alta Then
                        Grabando_Datos = False
                        Exit Function
                    End If
                End If
                If Enviando = False Then
                    Call Mk_Enabled(True)
                    Scr_Init(True, False)
                    Scr_Defecto()
                    Enfoque_Defecto(False, "")
                    Wacc = Cadena(Fila_Frm(0).Item("AIAFRM"))
                    If Wacc <> "" Then
                        Depura("     #### PROCESA ACCIONES AL INICIO DE CADA ALTA AIAFRM ####", False)
                        Call Procesa_Acciones(Wacc)
                    End If
                End If
            Else
                ' After an edit, the saved values are copied into the current list row while the
                ' list is briefly writable.
                Es_Modi = False
                Tb_Consulta()
                Registro()
                Call Mk_Enabled(False)
                Lista.ReadOnly = False
                For W = 0 To ListaDs.Tables(0).Columns.Count - 1
                    ' A column counts as this table's when the Lfic characters starting at X = Len
                    ' - Lfic - 1 equal Fic. For an 8-character name and Lfic 3, X is 4 and
                    ' characters 4 to 6 are compared. An empty date-type field ("F") does not
                    ' overwrite the list cell.
                    X = Len(ListaDs.Tables(0).Columns.Item(W).ColumnName) - Lfic - 1
                    If X > 0 Then
                        If Mid(ListaDs.Tables(0).Columns.Item(W).ColumnName, X, Lfic) = Fic Then
                            If Not Campos.Columns.IndexOf(ListaDs.Tables(0).Columns.Item(W).ColumnName) = -1 Then
                                With Texto(ListaDs.Tables(0).Columns.Item(W).ColumnName)
                                    If .Tip = "F" Then
                                        If Nada(.Text, False) = False Then
                                            Lista.Item(Lista.CurrentCell.RowNumber, W) = .Text
                                        End If
                                    Else
                                        Lista.Item(Lista.CurrentCell.RowNumber, W) = .Text
                                    End If
                                End With
                            End If
                        End If
                    End If
                Next W
                Lista.ReadOnly = True
                Enfoca_Lista()
                Wacc = Cadena(Fila_Frm(0).Item("AACFRM"))
                If Wacc <> "" Then
                    Depura("     #### PROCESA ACCIONES AL ACTUALIZAR LA LISTA AACFRM ####", False)
                    Call Procesa_Acciones(Wacc)
                End If
            End If
            ' Only a save in edit mode enables tab switching from the keyboard again.
            If Es_Alta = False Then Permite_ActivaTab_Teclado = True
            Enfoque_Defecto(False, "GRABANDO")
            Ultimo_Txt_Clickeado = ""
            Grabando_Datos = False
        End If
    End Function
    ''' <summary>
    ''' Moves a grid's current row up one line and shows a 1-based position. For example, index 2
    ''' becomes 1 and the message reads "Línea 2 de N". At index 0 it reselects the row and shows
    ''' the first-line message.
    ''' </summary>
    Private Sub MovePrevious_Detalle(ByVal GridNum As Short, ByVal Enfoca As Boolean)
        If GridDs(GridNum).Tables.Count = 0 Then Exit Sub
        If Grid(GridNum).CurrentRowIndex = 0 Then
            Grid(GridNum).Select(Grid(GridNum).CurrentRowIndex)
            Normal_Msg2()
            If Grid(GridNum).Visible Then Msg2.Text = "Primera línea ### " & Grid(GridNum).Nombre & " ### " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
        Else
            ' A message that holds "<< AVISO >>" is not cleared or restyled here.
            If InStr(Msg2.Text, "<< AVISO >>") = 0 Then
                Normal_Msg2()
                Msg2.Text = ""
            End If
            If Not Grid(GridNum).CurrentRowIndex = -1 Then
                Grid(GridNum).UnSelect(Grid(GridNum).CurrentRowIndex)
                Grid(GridNum).CurrentRowIndex = Grid(GridNum).CurrentRowIndex - 1
                Msg2.Text = "### " & Grid(GridNum).Nombre & " ### Línea " & Grid(GridNum).CurrentRowIndex + 1 & " de " & GridDs(GridNum).Tables(0).Rows.Count
            End If
        End If
        If Enfoca Then Texto("LISCTR_" & Grid(GridNum).Nombre).Focus()
    End Sub
End Class
