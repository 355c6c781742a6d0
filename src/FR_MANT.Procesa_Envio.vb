' Applies a pending command string to this maintenance screen's text boxes and then decides which
' text box gets focus. It also runs any actions queued for the screen. Procesa_Envio splits
' Comm_Envio into a target screen, a flag and name/value pairs. Each pair is written into a
' matching text box or handed to Procesa_Funcion as an assignment. The first box loaded is then
' remapped, by screen and Empresa flags, to the box that should take focus. Copy_Dt_Mk uses
' Registro_Cond to turn the current grid row into a condition, reloads that record into Dt_Mk, and
' copies its columns into the text boxes. It then refreshes grids, runs ACVFRM actions and fires
' linked ENL_ boxes.
Imports Meltavia.Select_Stat
Imports Meltavia.Version7
Imports MimeKit
Imports System.Runtime.InteropServices
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports SigPlusNET
Imports WinSCPnet
Imports Newtonsoft.Json
Imports System.Globalization.CultureInfo
Imports Meltavia.ServicioCorreoElecEspacio
Imports Microsoft.Graph
Imports Meltavia.FormEspera
Imports Microsoft.Kiota.Abstractions
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class FR_MANT
    Inherits Form

    Private Sub Procesa_Envio()
        Dim i As Short
        Dim Aux_Str As String = ""
        Dim Campo_Str As String, Content_Str As String
        Dim Partes() As String
        Dim NomC As String
        Dim Acciones_Str As String
        Dim txt As MiTextbox
        Abriendo_Otra = False
        If Not Glo_No_Enfoque_Envia Then
            No_Enfoque = False
            No_Enfoque1 = False
        End If
        Dim Es_de_este_fic As Boolean
        Dim SQL As String
        Dim Bul As Boolean
        If Comm_Envio <> "" Then
            SQL = Comm_Envio
            Pon_Barras(SQL)
            ' Partes(1) is the target screen, Partes(2) the sending screen and Partes(3) a flag;
            ' from index 4 on, elements alternate name and value.
            Partes = Get_Campos(SQL)
            Quita_Barras_Campos(Partes)
            ' Comm_Envio is cleared only when the flag is "1", so a command for another screen or
            ' with another flag stays pending; the focus logic at Fin_Envio still runs, with
            ' Aux_Str empty.
            If Partes(1) = Pantalla And UBound(Partes) > 2 And UBound(Partes) > 3 Then
                If Partes(3) = "1" Then
                    Procesando_Envio = True
                    Last_Texto_Tecleado = ""
                    Comm_Envio = ""
                    If Not Impar(UBound(Partes)) Then
                        MsgBox("AVISO: Incorrecto número de campos")
                        Procesando_Envio = False
                        Glo_No_Enfoque_Envia = False
                        GoTo Fin_Envio
                    End If
                    For i = 4 To UBound(Partes) Step 2
                        Campo_Str = Partes(i)
                        Content_Str = Partes(i + 1)
                        ' The screen prefix is searched for as a substring of the list, so
                        ' "M-CAC-FRUT" matches through "M-CAC". Only code fields named CODD... or
                        ' ARTD... qualify.
                        If Par("ARTAEA") = "S" And InStr("M-CRC,M-CPC,M-CAC,M-CFC,M-CRP,M-CPP,M-CAP,M-CFP,M-CMO,M-TPV,M-CEN,M-CRR", Mid(Pantalla, 1, 5)) > 0 _
                              And (Mid(Campo_Str, 1, 4) = "CODD" Or Mid(Campo_Str, 1, 4) = "ARTD") Then
                            Dim NomSin As String = Replace(Campo_Str, "CODD", "UNICAJD")
                            If Partes(2) <> "M-ARA" And TextoText(NomSin) = Content_Str Then
                                'Si hay disparado evento de cambio de texto con 
                                Dim Precio_NUM As Double
                                Dim Precio_FOR As Double
                                ' Buscar_Art's result replaces the value to be written, and
                                ' Precio_NUM is then put into the UNICAJ box.
                                Content_Str = Buscar_Art(Content_Str, "", "", "", "", Campo_Str, "", "", Precio_NUM, Precio_FOR, "", "")
                                If Existe_Texto(NomSin) And Mid(NomSin, 1, 6) = "UNICAJ" Then
                                    Texto(NomSin).Text = Precio_NUM
                                End If
                            End If
                        End If
                        If Campo_Str <> "" Then
                            ' A name with no text box on this screen becomes a FUN-ASIGNACION
                            ' call, with "#" in the name turned into "!" and "\|" in the value
                            ' turned into "|". Such fields never become focus candidates.
                            If Not Existe_Texto(Campo_Str) Then
                                Campo_Str = Replace(Campo_Str, "#", "!")
                                Procesa_Funcion("(FUN-ASIGNACION=" & Campo_Str & "|" & Trim(Replace(Content_Str, "\|", "|")))
                            Else
                                txt = Texto(Campo_Str)
                                Es_de_este_fic = True

                                If Buscando Then
                                    'En busquedas no obedece a SOLO_DE_ESTE_FIC
                                    If InStr("DESDRC,DESDPC,DESDAC,DESDFC,DESDRP,DESDPP,DESDAP,DESDFP", Campo_Str) > 0 Then
                                        Es_de_este_fic = False
                                    End If
                                End If

                                ' While searching a screen bound to a file, an editable box that
                                ' belongs to neither file check and has an empty Con is left
                                ' unloaded.
                                If Buscando And Fic <> "" And Es_de_este_fic Then
                                    If Not txt.ReadOnly AndAlso
                                         Not Es_Del_Fichero(txt.Nombre, txt.Lis) AndAlso
                                         Not Es_De_Este_Fichero(txt.Nombre, txt.Lis) Then
                                        If txt.Con = "" Then
                                            'Buscando
                                            'Aunque este habilitado no se carga el texto si no pertenece al fichero SOLO_DE_ESTE_FIC = S
                                            Es_de_este_fic = False
                                        End If
                                    End If
                                End If

                                ' Read-only boxes are skipped, except on screens whose name starts
                                ' with "U-MARCA".
                                If Es_de_este_fic And (Not txt.ReadOnly Or
                                        Mid(Pantalla, 1, 7) = "U-MARCA") Then
                                    Dim Valor As String
                                    Valor = Trim(Replace(Content_Str, "\|", "|"))
                                    If txt.Text = Valor Then
                                        'Para que dispare eventos si se machaca el mismo valor
                                        txt.Text = ""
                                    End If
                                    'Controlar el tamaño
                                    If txt.Tip = "A" Or txt.Tip = "F" Then
                                        ' Only types A and F are truncated, and only when
                                        ' MaxLength is positive: with MaxLength 10 and a
                                        ' 14-character value, the user is warned and the first 10
                                        ' characters are kept and trimmed.
                                        If txt.MaxLength > 0 And txt.MaxLength < Len(Valor) Then
                                            MsgBox("AVISO: El texto " & Chr(13) & Valor & Chr(13) & " ha sido truncado por exceso de tamaño" & Chr(13) & "Texto de pantalla : " & txt.Nombre, MsgBoxStyle.Critical)
                                            Valor = Trim(Mid(Valor, 1, txt.MaxLength))
                                        End If
                                    End If
                                    txt.Text = Valor
                                    ' Aux_Str remembers the first box actually loaded; Fin_Envio
                                    ' starts from it to choose the focus target.
                                    If Aux_Str = "" Then
                                        Aux_Str = txt.Nombre
                                    End If
                                End If
                            End If
                        End If
                    Next i
                End If

                Procesando_Envio = False
                Glo_No_Enfoque_Envia = False
                ' A pending Glo_AccionesTempEnviar is moved to Glo_AccionesTemporizador and
                ' cleared, so it is handed on once per processed command.
                If Glo_AccionesTempEnviar <> "" Then
                    Glo_AccionesTemporizador = Glo_AccionesTempEnviar
                    Glo_AccionesTempEnviar = ""
                End If
            End If
' From here Aux_Str is remapped from the loaded field to the field the user should fill next; each
' remap applies only if the loaded box holds text.
Fin_Envio:
            ' On these screens, a loaded LOTD... box moves focus to the CAND... box with the same
            ' suffix.
            If Pantalla = "M-CAC-AGRO" Or Pantalla = "M-CFC-AGRO" Or Mid(Pantalla, 1, 8) = "M-CAC-FR" Or Pantalla = "M-CFC-FRUT" Then
                If TextoText(Aux_Str) <> "" Then
                    Aux_Str = Replace(Aux_Str, "LOTD", "CAND")
                End If
            ElseIf Pantalla = "M-CAC-LAVA" Then
                If TextoText(Aux_Str) <> "" Then
                    Aux_Str = Replace(Aux_Str, "CODD", "TEXD")
                End If
            ElseIf InStr("M-CRC,M-CPC,M-CAC,M-CFC,M-CRP,M-CPP,M-CAP,M-CFP,M-CMO,M-TPV,M-CEN,M-CRR", Mid(Pantalla, 1, 5)) > 0 _
                                      And (Mid(Aux_Str, 1, 4) = "CODD" Or Mid(Aux_Str, 1, 4) = "ARTD") Then
                If TextoText(Aux_Str) <> "" Then
                    ' A LINART value of "T" sends focus to the description box DESD...; otherwise
                    ' the priority chain below applies.
                    If TextoText("LINART") = "T" Then
                        Aux_Str = Replace(Aux_Str, "CODD", "DESD")
                        Aux_Str = Replace(Aux_Str, "ARTD", "DESD")
                    Else
                        'Prioridad1
                        Bul = False
                        If Not Bul And Comun_Publico.Empresa("EVTATRO") Then
                            ' Aux_Str is renamed before the visibility check, so later steps start
                            ' from the ALMD name even when that box is not chosen.
                            Aux_Str = Replace(Aux_Str, "CODD", "ALMD")
                            Aux_Str = Replace(Aux_Str, "ARTD", "ALMD")
                            NomC = Replace(Aux_Str, "CAND", "ALMD")
                            If Existe_Texto(NomC) Then
                                If Texto(NomC).Visible And Not Texto(NomC).ReadOnly Then
                                    Aux_Str = NomC
                                    Bul = True
                                End If
                            End If
                        End If
                        If Not Bul And Comun_Publico.Empresa("DENTISTA") Then
                            Aux_Str = Replace(Aux_Str, "CODD", "TEXD")
                            Aux_Str = Replace(Aux_Str, "ARTD", "TEXD")
                            NomC = Replace(Aux_Str, "CAND", "TEXD")
                            If Existe_Texto(NomC) Then
                                If Texto(NomC).Visible And Not Texto(NomC).ReadOnly Then
                                    Aux_Str = NomC
                                    Bul = True
                                End If
                            End If
                        End If

                        'Prioridad2
                        If Not Bul And Not Comun_Publico.Empresa("EVVIVIA") Then
                            NomC = Aux_Str
                            Aux_Str = Replace(Aux_Str, "CODD", "CAND")
                            Aux_Str = Replace(Aux_Str, "ARTD", "CAND")
                            If Not Existe_Texto(Aux_Str) Then
                                Aux_Str = NomC
                            End If

                            If Not Comun_Publico.Empresa("RALRELIA") And Not Comun_Publico.Empresa("BELDERIX") Then
                                If Comun_Publico.Empresa("BELVIMEX") Then
                                    NomC = Aux_Str
                                Else
                                    ' Under one Empresa flag the CAND name itself is rechecked
                                    ' instead of its CAJD counterpart.
                                    NomC = Replace(Aux_Str, "CAND", "CAJD")
                                End If
                                If Existe_Texto(NomC) Then
                                    If Texto(NomC).Visible And Not Texto(NomC).ReadOnly Then
                                        Aux_Str = NomC
                                        Bul = True
                                    End If
                                End If
                                ' The LOTD name is derived from whichever of CAND or CAJD Aux_Str
                                ' now holds.
                                NomC = Replace(Aux_Str, "CAND", "LOTD")
                                NomC = Replace(NomC, "CAJD", "LOTD")
                                If Existe_Texto(NomC) Then
                                    If Texto(NomC).Visible And Not Texto(NomC).ReadOnly Then
                                        If Not Comun_Publico.Empresa("GARVABEX") Then
                                            If Not (Pantalla = "M-CPC-AMP" And NomC = "LOTDPC") Then
                                                Aux_Str = NomC
                                            End If
                                        End If
                                        ' Bul is set even when a flag or the M-CPC-AMP/LOTDPC
                                        ' exception keeps the earlier target, so the existing
                                        ' choice stands.
                                        Bul = True
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If
            ' On M-CAP-FRUT, under any of four Empresa flags, the CANDAP target is swapped for
            ' F_BULDAP; if no such box exists, no focus is set.
            If Aux_Str = "CANDAP" And Pantalla = "M-CAP-FRUT" Then
                If Comun_Publico.Empresa("BELDERIX") Or Comun_Publico.Empresa("RALRELIA") Or Comun_Publico.Empresa("DALLERO") Or Comun_Publico.Empresa("SOLVELIO") Then
                    Aux_Str = "F_BULDAP"
                End If
            End If
            If Comun_Publico.Empresa("VELRENEX") Then
                If (Aux_Str = "LOTDRC" Or Aux_Str = "LOTDPC" Or Aux_Str = "LOTDAC" Or Aux_Str = "LOTDFC") Then
                    ' Replacing "LOT" with "CAN" turns LOTDRC into CANDRC.
                    Aux_Str = Replace(Aux_Str, "LOT", "CAN")
                End If
            End If
            ' The chosen box gets focus with all its text selected and is recorded in
            ' Ultimo_Txt_Clickeado; if Aux_Str is empty or not a text box, nothing is focused.
            If Aux_Str <> "" And Existe_Texto(Aux_Str) Then
                Texto(Aux_Str).Focus()
                Texto(Aux_Str).SelectionStart = 0
                Texto(Aux_Str).SelectionLength = Len(Texto(Aux_Str).Text)
                Ultimo_Txt_Clickeado = Aux_Str
            End If
        End If

        If Comm_Pantalla = Pantalla Then
            ' FUN-CURSOR-FIN discards the queued actions and leaves before any default focus; in
            ' this branch Comm_Pantalla is not cleared.
            If InStr(Comm_Pantalla_Acciones, "FUN-CURSOR-FIN") > 0 And Pantalla <> "TAC-TEC" Then
                Comm_Pantalla_Acciones = ""
                Exit Sub
            Else
                Acciones_Str = Comm_Pantalla_Acciones
                Comm_Pantalla_Acciones = ""
                Comm_Pantalla = ""
                Procesando_Comm_Pantalla_Acciones = True
                ' Search actions are refused during an add or a modify, and the message names the
                ' record via Clave_Txt_Textos.
                If (InStr(Acciones_Str, "BOT-HER-BUS") > 0 Or InStr(Acciones_Str, "BUSCAR") > 0) And (Es_Modi Or Es_Alta) Then
                    If Es_Modi Then
                        NomC = "la modificación"
                    Else
                        NomC = "el alta"
                    End If
                    MsgBox("Finalice " & NomC & " de " & Fi1Frm & " " & Clave_Txt_Textos() & " para poder hacer búsquedas")
                Else
                    Procesa_Acciones(Acciones_Str)
                End If
                Procesando_Comm_Pantalla_Acciones = False
                Procesando_Acciones = False
            End If
        End If
        ' On the first load, default focus is applied unless the actions already focused a box or
        ' changed tab, and then the routine ends.
        If Primera_Carga Then
            If Not Ha_Enfocado_Txt_En_Acciones And Not Tab_Cambiado_Acciones Then
                ' No_CambiaTab is held True only for the duration of the Enfoque_Defecto call.
                No_CambiaTab = True
                Enfoque_Defecto(False, "")
                No_CambiaTab = False
            End If
            Exit Sub
        Else
            Bul = False
            ' With no focus target from the command, a changed Last_Pantalla and focus not
            ' suppressed, focus goes back to Ultimo_Txt if that box is editable.
            If Aux_Str = "" And Comun_Publico.Last_Pantalla <> Pantalla And Not (No_Enfoque Or No_Enfoque1) Then
                If Not Nada(Ultimo_Txt, False) Then
                    If Existe_Texto(Ultimo_Txt) Then
                        If Not Texto(Ultimo_Txt).ReadOnly Then
                            Bul = True
                            Texto(Ultimo_Txt).Focus()
                            Texto(Ultimo_Txt).SelectionStart = 0
                            Texto(Ultimo_Txt).SelectionLength = Len(Texto(Ultimo_Txt).Text)
                            Ultimo_Txt_Clickeado = Ultimo_Txt
                        End If
                    End If
                End If
            End If
            ' The final fallback runs only on tab 0 with a non-empty list. Outside add or modify,
            ' LISCTR gets focus, and the current grid row is reselected.
            If Not Ha_Enfocado_Txt_En_Acciones And Not Bul And Tab_Act() = 0 Then
                If Hay_Lista AndAlso ListaDs.Tables.Count > 0 Then
                    If ListaDs.Tables(0).Rows.Count > 0 Then
                        If Not Es_Alta And Not Es_Modi Then
                            If Existe_Texto("LISCTR") Then
                                Texto("LISCTR").Focus()
                            End If
                        End If
                        If Lista.CurrentRowIndex <> -1 Then
                            Lista.Select (Lista.CurrentRowIndex)
                        End If
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds a condition for the current grid row from list columns that exist in Campos and are
    ''' unique, or from all such columns when Cols_Selec contains DISTINCT. Each term is prefixed
    ''' with " AND " and the joined text goes through Quita_and. String values are wrapped in double
    ''' quotes with inner quotes doubled, so Ab"c becomes "Ab""c". Dates and doubles are built by
    ''' Construct with "F" and "N", and other types are appended unquoted. If reading a cell at the
    ''' current row throws, the row before it is read instead. With no tables the result is empty.
    ''' </summary>
    Private Function Registro_Cond() As String
        If ListaDs.Tables.Count = 0 Then Return ""

        Dim cond As String
        Dim AuxStr As String
        Dim i As Short

        'Aconsejable para hacer selects que adquieran solo un registro
        cond = ""
        For i = 0 To ListaDs.Tables(0).Columns.Count - 1
            AuxStr = ListaDs.Tables(0).Columns(i).ColumnName
            If Campos.Columns.IndexOf(AuxStr) <> -1 AndAlso (Campos.Columns(AuxStr).Unique Or
                               InStr(Cols_Selec, "DISTINCT") > 0) Then
                Select Case Campos.Columns(AuxStr).DataType.ToString
                    Case "System.String"
                        Try
                            cond = cond & " AND " & AuxStr & " = " & Chr(34) & Replace(Lista.Item(Lista.CurrentCell.RowNumber, i) & "", Chr(34), Chr(34) & Chr(34)) & Chr(34)
                        Catch ex As Exception
                            cond = cond & " AND " & AuxStr & " = " & Chr(34) & Replace(Lista.Item(Lista.CurrentCell.RowNumber - 1, i) & "", Chr(34), Chr(34) & Chr(34)) & Chr(34)
                        End Try
                    Case "System.DateTime"
                        Try
                            cond = cond & Construct(Lista.Item(Lista.CurrentCell.RowNumber, i), AuxStr, "F", False)
                        Catch ex As Exception
                            cond = cond & Construct(Lista.Item(Lista.CurrentCell.RowNumber - 1, i), AuxStr, "F", False)
                        End Try
                    Case "System.Double"
                        Try
                            cond = cond & Construct(Lista.Item(Lista.CurrentCell.RowNumber, i), AuxStr, "N", False)
                        Catch ex As Exception
                            cond = cond & Construct(Lista.Item(Lista.CurrentCell.RowNumber - 1, i), AuxStr, "N", False)
                        End Try
                    Case Else
                        Try
                            cond = cond & " AND " & AuxStr & " = " & Lista.Item(Lista.CurrentCell.RowNumber, i)
                        Catch ex As Exception
                            cond = cond & " AND " & AuxStr & " = " & Lista.Item(Lista.CurrentCell.RowNumber - 1, i)
                        End Try
                End Select
            End If
        Next
        cond = Quita_and(cond)
        Return cond
    End Function


    Private Sub Copy_Dt_Mk(ByVal CompruebaEnlaces As Boolean, ByVal ActualizaSiempre As Boolean)

        Dim i As Short
        Dim j As Short
        Dim t As Short
        Dim Cond_Actual As String
        Dim SQL As String
        Dim Aux_Str As String
        Dim Aux() As String

        ' With a list, a missing dataset, no tables or no rows cancels the edit (unless already
        ' cancelling) and leaves before Rarena.
        If Hay_Lista Then
            If ListaDs Is Nothing Then
                If Not Cancelando Then Cancelar()
                Exit Sub
            End If
            If ListaDs.Tables.Count = 0 Then
                MsgBox("Definición incorrecta de datos")
                If Not Cancelando Then Cancelar()
                Exit Sub
            End If
            If ListaDs.Tables(0).Rows.Count = 0 Then
                'No se ha encontrado ningún registro
                If Not Cancelando Then Cancelar()
                Exit Sub
            End If
        End If

        Rarena()

        Copiando_Dt_Mk = True
        ' The row condition is also kept in Select_Actual.
        Cond_Actual = Registro_Cond()
        Select_Actual = Cond_Actual
        If Campos_Str = "" Then
            'error
            Rnormal()
            Copiando_Dt_Mk = False
            Exit Sub
        End If

        SQL = Fic

        t = 1
        Do
            Dt_Mk = Datos.Lee_Datos(SQL, Campos_Str, Cond_Actual, "", "", Cnn, Fic_Logicos, "")
            Deshabilita_Cambio_Grid = True

            If Dt_Mk.Tables.Count = 0 Then
                Try
                    If t = 1 Then
                        'No encontrado ninguno con el condSQL , busca con *
                        t = t + 1
                        Campos_Str = "*"
                        Continue Do
                    End If

                Catch ex As Exception
                    If Not Ejecutando_Tarea Then
                        MsgBox("Sub Copy_Dt_Mk->" & ex.ToString)
                    End If
                End Try
                Exit Do
            Else
                GoTo Ok_copy
            End If

        Loop

        MsgBox("Definición incorrecta de Datos")

' Shared exit for both success and failure, so Datos_ok and Datos_ant end True and
' Listas_Ordenadas is emptied either way.
Fin_Copia:
        Copiando_Dt_Mk = False
        Listas_Ordenadas = ""
        Datos_ok = True
        Datos_ant = True
        Pantalla_Limpia = False
        Rnormal()

        Exit Sub

Ok_copy:
        ' Row 0 is copied column by column into the box ITxt maps the column name to, skipping the
        ' RTF column. With no rows the boxes keep their values, but grids and actions still run.
        If Dt_Mk.Tables(0).Rows.Count > 0 Then
            For i = 0 To Dt_Mk.Tables(0).Columns.Count - 1
                If Dt_Mk.Tables(0).Columns(i).ColumnName <> CampoRtf Then
                    MTxt(ITxt(Dt_Mk.Tables(0).Columns(i).ColumnName)).Text = RCadena(Dt_Mk.Tables(0).Rows(0).Item(i))
                    Edita_Texto(MTxt(ITxt(Dt_Mk.Tables(0).Columns(i).ColumnName)))
                    'Que no continue generando AL por cambio de Texto
                    If Cancela_Accion Then Cancela_Accion = False
                    If Cancela_Bot Then Cancela_Bot = False
                End If
            Next

            If CampoRtf <> "" Then
                ' The RTF box is emptied first, so a failed load leaves it blank instead of
                ' showing the previous record.
                MiRtf.Rtf = ""
                Try
                    MiRtf.Rtf() = Dt_Mk.Tables(0).Rows(0).Item(CampoRtf)
                Catch ex As Exception
                    If Not Ejecutando_Tarea Then MsgBox("Sub Copy_Dt_Mk->" & ex.ToString)
                End Try
            End If
        End If
        Depura("      Ha copiado en los textos los datos del registro", False)
        Deshabilita_Cambio_Grid = False
        'Deberia actualizar solo el nivel del grid que ha cambiado de registro
        Actualiza_Grids(True, ActualizaSiempre)

        ' ACVFRM from the form's first definition row is split by Get_Partes, and each part from
        ' index 1 onward is run through Procesa_Acciones. The cancel flags are then cleared.
        Aux_Str = Cadena(Fila_Frm(0)("ACVFRM"))
        If Aux_Str <> "" Then
            Depura("     #### PROCESA ACCIONES VISUALIZACION REGISTRO ACVFRM ####", False)
            Aux = Get_Partes(Aux_Str)
            For j = 1 To UBound(Aux)
                Procesa_Acciones(Aux(j))
            Next
            If Cancela_Accion Then Cancela_Accion = False
            If Cancela_Bot Then Cancela_Bot = False
        End If

        ' Each box named ENL_... whose text is not "1" is scanned from its last "_" backwards, and
        ' up to 10 characters after an underscore name a source box. Example: ENL_CLI_CODDRC tries
        ' CODDRC first, then CLI_CODDRC, and only the first existing box triggers Haz_Enlazas.
        If CompruebaEnlaces Then
            For i = 0 To UBound(MTxt) - 1
                'Llama a los enlazados si ha cambiado el dt_mk de esta pantalla
                If Mid(MTxt(i).Nombre, 1, 4) = "ENL_" Then
                    If MTxt(i).Text <> "1" Then
                        For j = Len(MTxt(i).Nombre) To 1 Step -1
                            If Mid(MTxt(i).Nombre, j, 1) = "_" Then
                                If Existe_Texto(Mid(MTxt(i).Nombre, j + 1, 10)) Then
                                    Haz_Enlazas(Texto(Mid(MTxt(i).Nombre, j + 1, 10)), True, False)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        GoTo Fin_Copia

    End Sub


End Class
