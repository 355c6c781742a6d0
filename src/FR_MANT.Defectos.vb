' Sets starting values for the form's text controls, clears the screen, searches and replaces text
' across fields and grid rows, deletes rows from the PCL, PPL and PAL tables, and copies one
' screen definition to another. Everything works on the shared MTxt array of text controls,
' indexed by position or by name through ITxt. Scr_Defecto, Textos_Lista_Defecto and
' Textos_Libres_Defecto each choose a subset of texts and pass every name to Pon_Defecto, which
' holds the per-text rules. Scr_Init clears the texts while Desactiva_TextChange is set, then
' reapplies the free-text defaults, so the flag must be cleared again before those defaults run.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports CrystalDecisions.Shared

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Disable Warning IDE1006 ' Estilos de nombres

#Enable Warning IDE1006 ' Estilos de nombres

#Region "Textos por defecto(Lista)"
    ''' <summary>
    ''' Applies defaults only to texts bound to grid GridNum, meaning texts whose Lis maps through
    ''' Gi to that grid number. Texto_Tecleado is cleared first, as in Scr_Defecto and Scr_Init.
    ''' </summary>
    Private Sub Textos_Lista_Defecto(ByVal GridNum As Short)
        Dim Col, I As Short
        Texto_Tecleado = ""
        For Col = 0 To UBound(MTxt) - 1
            If MTxt(Col).Lis <> "" AndAlso Gi.Item(MTxt(Col).Lis) = GridNum Then
                If Campos_Grid(Gi.Item(MTxt(Col).Lis)).Columns(MTxt(Col).Nombre).Unique Then
                    ' A unique grid column that has no default but appears in the grid's Con
                    ' string triggers a warning on every screen except U-DPCM, and processing
                    ' continues anyway.
                    If CType(MTxt(Col).Def, String) = "" AndAlso InStr(Grid(Gi.Item(MTxt(Col).Lis)).Con, MTxt(Col).Nombre) > 0 Then
                        If Pantalla <> "U-DPCM" Then
                            MsgBox("AVISO: El texto " + MTxt(Col).Nombre + " debería tener un valor por defecto para poder añadir líneas")
                        End If
                    End If
                End If
                ' The default is always applied. Linked lookups run afterwards, so they see the
                ' new value.
                Pon_Defecto(MTxt(Col).Nombre)
                If MTxt(Col).En1 <> "" Then
                    Haz_Enlazas(MTxt(Col), True, False)
                End If
            End If
        Next
    End Sub
#End Region

#Region "Textos fichero por defecto"
    'Fic contiene un número de orden para el posterior reconocimiento de los textos libres
    Private Sub Textos_Libres_Defecto()
        Dim Col As Short
        For Col = 0 To UBound(MTxt) - 1
            ' And binds tighter than Or here, so a text qualifies when Fic is empty, or when it is
            ' not grid-bound and its last Lfic characters differ from Fic. For example, with Lfic
            ' 3 and Fic "CLI", "NOMBRECLI" is skipped while "NOMBRE" is defaulted. Names no longer
            ' than Lfic are never defaulted.
            If Len(MTxt(Col).Nombre) > Lfic AndAlso (Fic = "" Or MTxt(Col).Lis = "" _
            And Mid(MTxt(Col).Nombre, Len(MTxt(Col).Nombre) - Lfic + 1, Lfic) <> Fic) Then
                Pon_Defecto(MTxt(Col).Nombre)
            End If
        Next
    End Sub
#End Region

#Region "Pantalla por defecto"
    Private Sub Scr_Defecto()
        Dim Col As Short
        Defecto_Enlazados_Cambiados = ""
        Texto_Tecleado = ""
        ' The flag is raised only while the non-grid defaults are applied.
        ' Defecto_Enlazados_Cambiados is emptied both before and after, so names collected during
        ' this pass do not leak into later calls.
        Haciendo_Scr_Defecto = True
        For Col = 0 To UBound(MTxt) - 1
            If MTxt(Col).Lis = "" Then
                Pon_Defecto(MTxt(Col).Nombre)
            End If
        Next
        Defecto_Enlazados_Cambiados = ""
        Haciendo_Scr_Defecto = False
    End Sub
#End Region

#Region "Asignar defecto"
    Private Sub Pon_Defecto(ByVal Txt As String)
        Dim Valor As String 'valor Txt
        Dim Aux As String
        Dim Eventargs As New System.EventArgs
        Dim Caracter1 As String 'Para ver si es = o NOTs
        Dim Valor_Anterior As String
        Dim Ver_Datos As Boolean

        ' Names starting with ENL_ never receive a default and are never truncated.
        If Mid(Txt, 1, 4) <> "ENL_" Then 'Los enlazados no tienen defecto 31/01/2011
            Valor_Anterior = MTxt(ITxt(Txt)).Text
            ' Grid-bound texts always count as showing data. Free texts take this state from
            ' Datos_ant.
            If MTxt(ITxt(Txt)).Lis <> "" Then
                Ver_Datos = True
            Else
                Ver_Datos = Datos_ant
            End If
            'Los defectos no deben ponerse si el tipo es fecha y el valor es distinto a la fecha del ejercicio
            'Esto se hace para que no se introduzca una fecha para el nuevo ejercicio, sino la del ejercabi
            'Siempre que se este en mantenimiento. Si se está en consultas o listados ya no se hace
            If Not (MTxt(ITxt(Txt)).Rep = "F" And CStr(MTxt(ITxt(Txt)).Text) <> "") _
            And (Not Ver_Datos And Cadena(Fila_Frm(0).Item("TIPFRM")) = "M" Or MTxt(ITxt(Txt)).Rep <> "S" Or Nada(MTxt(ITxt(Txt)).Text, False)) Then
                ' Reached when the text is not a filled Rep "F" text, and the form is a
                ' maintenance one (TIPFRM "M") without data, or Rep is not "S", or the current
                ' text is empty according to Nada.
                Aux = MTxt(ITxt(Txt)).Def
                If Aux <> "" Then
                    ' Symbols are translated before field references. Field references are
                    ' translated again just before assignment.
                    Aux = Traduce_Campos(Traduce_Simbolos(Aux, True), False)

                    Caracter1 = Mid(Aux, 1, 1)
                    ' A default starting with "=" assigns nothing here. It still reaches the
                    ' unchanged-value check below.
                    If Caracter1 <> "=" Then
                        ' A default in parentheses is evaluated as an expression by
                        ' Procesa_Funcion instead of being copied.
                        If Mid(Aux, 1, 1) = "(" Then 'Po ejemplo se ha puesto (IMP+IMPUESTO) 02/06/2021
                            MTxt(ITxt(Txt)).Text = Procesa_Funcion(Aux)
                        Else
                            ' For date-type texts, a default that is not already a date is
                            ' converted through mk_fec.
                            If Aux <> "" And MTxt(ITxt(Txt)).Tip = "F" AndAlso Not IsDate(Aux) Then  'Modificado 29/8/2018 antes "<>"Then
                                Aux = mk_fec(Aux)
                            End If
                            ' The literal NULL leaves the current text as it is.
                            If Aux <> "NULL" Then
                                Aux = Traduce_Campos(Aux, False) 'Antes de poner el defecto hay que traducir los campos que hubiera ****
                                MTxt(ITxt(Txt)).Text = Aux
                            End If
                        End If
                    End If
                    ' When the default equals the old value, the change handler is called
                    ' directly. Grid texts use GridText_TextChanged, so dependent logic still runs
                    ' as if the value had been set.
                    If MTxt(ITxt(Txt)).Text = Valor_Anterior Then
                        If MTxt(ITxt(Txt)).Lis <> "" Then
                            GridText_TextChanged(MTxt(ITxt(Txt)), Eventargs)
                        Else
                            Text_TextChanged(MTxt(ITxt(Txt)), Eventargs)
                        End If
                    End If
                ElseIf MTxt(ITxt(Txt)).Rep <> "F" AndAlso InStr(Defecto_Enlazados_Cambiados, Txt) <= 0 Then  'Este era el problema en los enlazados
                    ' With no default, a Rep "S" text keeps its value and only gets its change
                    ' handler. Other texts are cleared unless their name is listed in
                    ' Defecto_Enlazados_Cambiados.
                    If MTxt(ITxt(Txt)).Rep = "S" Then
                        Text_TextChanged(MTxt(ITxt(Txt)), Eventargs)
                    ElseIf MTxt(ITxt(Txt)).Def <> "NULL" Then
                        MTxt(ITxt(Txt)).Text = ""
                    End If
                End If
            ElseIf MTxt(ITxt(Txt)).Rep = "S" Then
                ' A Rep "S" text that was skipped has its column caption updated through
                ' Set_Campos_Mod and its linked lookups refreshed.
                Campos.Columns(Txt).Caption = Set_Campos_Mod(Campos.Columns(Txt).Caption, True, Campos.Columns(Txt).ColumnName)
                If MTxt(ITxt(Txt)).En1 <> "" AndAlso MTxt(ITxt(Txt)).Rep = "S" Then
                    Haz_Enlazas(MTxt(ITxt(Txt)), True, False)
                End If
            End If
            ' The result is cut to Max characters. For example, Max 5 turns "ABCDEFG" into
            ' "ABCDE". Development builds warn first, except on screen U-COM-PORT.
            If Len(MTxt(ITxt(Txt)).Text) > MTxt(ITxt(Txt)).Max Then
                If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                    If Pantalla <> "U-COM-PORT" Then
                        MsgBox("**** AVISO IMPORTANTE **** Texto " + MTxt(ITxt(Txt)).Nombre _
                               + " EL VALOR POR DEFECTO ES MÁS LARGO QUE EL MAXTXT #" _
                               + MTxt(ITxt(Txt)).Text + "# MAX:" + CStr(MTxt(ITxt(Txt)).Max))
                    End If
                End If
                MTxt(ITxt(Txt)).Text = Mid(MTxt(ITxt(Txt)).Text, 1, MTxt(ITxt(Txt)).Max)
            End If
        End If
    End Sub
#End Region

#Region "Inicializa Pantalla"
    ''' <summary>
    ''' Clears radio buttons and texts and resets Acumula_Cambios. When Moviendo_Lista is False it
    ''' then reapplies the free-text defaults, and it refreshes the grids if asked.
    ''' </summary>
    Private Sub Scr_Init(ByVal Refresca_Grids As Boolean, Optional ByVal Moviendo_Lista As Boolean = False)
        ' paso 1 borrar cajas de texto y radio buttons
        Dim Con1 As Short
        Dim Con2 As Short
        Dim Aux As String
        Texto_Tecleado = ""
        ' Change handlers stay suppressed while the texts are blanked. They are re-enabled before
        ' Textos_Libres_Defecto, whose defaults must fire them.
        Desactiva_TextChange = True
        Acumula_Cambios = False
        For Con1 = 0 To UBound(MCua) - 1
            ' Every control inside each MCua container is cast to RadioButton, so a container may
            ' hold nothing else.
            For Con2 = 0 To CType(MCua(Con1).Controls.Count - 1, Short)
                CType(MCua(Con1).Controls(Con2), RadioButton).Checked = False
            Next
        Next
        For Con1 = 0 To UBound(MTxt) - 1
            ' Rep "F" texts are never cleared. Rep "S" texts are cleared only while searching or
            ' accepting. In new-record mode, a text whose default contains "FUN-" is kept.
            If MTxt(Con1).Rep <> "F" And (Buscando Or Aceptando Or MTxt(Con1).Rep <> "S" And Not (Es_Alta And InStr(MTxt(Con1).Def, "FUN-") > 0)) Then
                If Mid(MTxt(Con1).Nombre, 1, 4) <> "ENL_" Then
                    If Moviendo_Lista Then
                        ' When moving through a list, texts whose caption maps to table 1 in
                        ' Campos_Tab and that do not belong to the file keep their value.
                        If Not (Campos_Tab(Campos.Columns(MTxt(Con1).Nombre).Caption) = 1 And Not Es_Del_Fichero(MTxt(Con1).Nombre, "")) Then
                            MTxt(Con1).Text = ""
                        End If
                    Else
                        MTxt(Con1).Text = ""
                    End If
                ElseIf Moviendo_Lista Then
                    ' ENL_ texts are only touched when moving the list, and then they are set to
                    ' "0", not emptied.
                    MTxt(Con1).Text = "0"
                End If
            End If
        Next
        Desactiva_TextChange = False
        If Not Moviendo_Lista Then Textos_Libres_Defecto()
        If Refresca_Grids Then Actualiza_Grids(True, False)
        Pantalla_Limpia = True
    End Sub
#End Region

#Region "Por buscaciones"
    ''' <summary>
    ''' Fills texts with their search expression Bus, evaluated by Procesa_Funcion, while change
    ''' handlers are suppressed.
    ''' </summary>
    Private Sub Busqueda_Defecto()
        Dim Col As Short
        Desactiva_TextChange = True
        For Col = 0 To UBound(MTxt) - 1
            ' Rep "F" texts qualify only when searching and empty. The second half repeats the Rep
            ' "S" and "FUN-" rule used in Scr_Init.
            If (MTxt(Col).Rep <> "F" Or Buscando And MTxt(Col).Text = "") _
                    And (Buscando Or MTxt(Col).Rep <> "S" And Not (Es_Alta And InStr(MTxt(Col).Def, "FUN-") > 0)) Then
                MTxt(Col).Text = Procesa_Funcion(MTxt(Col).Bus)
            End If
        Next
        Desactiva_TextChange = False
    End Sub

#End Region

#Region "Para buscar un texto en TODO el wsofys"
    ''' <summary>
    ''' Writes every field and grid cell containing Texto to a timestamped text file in WsofysPath,
    ''' then opens that file in Notepad.
    ''' </summary>
    Private Sub Busca_Texto(ByVal Texto As String)
        Dim Col As Short
        Dim Fila As Short
        Dim Con1 As Short
        Dim Txt As MiTextbox
        Dim Lis As MiDataGrid
        Dim Aux As String
        Dim Car As Short
        Dim Txto As String
        Dim Crear_Cabecera As Boolean
        Dim Num As Short
        Dim Espera_Fin As Boolean
        Dim Auxstr() As String
        Dim Linea As Short
        Dim Para_Not As String
        Dim Fecha_Hora As String
        Dim Lista_Texto As Short

        'Se guarda para ver lo que salga
        Dim Fi As String

        Fecha_Hora = Format(Now, "yyyyMMddHHmmssms")
        FileOpen(1, WsofysPath + "\WTEXTO_" + Fecha_Hora + ".TXT", OpenMode.Output)
        ' Finally closes file number 1 even when a grid step throws. Notepad is only launched
        ' after the file is closed.
        Try

        ' MTxt is indexed by Campos column position, so the two must stay aligned. AVIFRM and
        ' grid-bound texts are skipped.
        For Col = 0 To Campos.Columns.Count - 1
            Txt = MTxt(Col)
            If Txt.Nombre <> "AVIFRM" And Txt.Lis = "" And InStr(Txt.Text, Texto) > 0 Then   'Ya se verán en el Grid
                PrintLine(1, "### Campo : " + formato(Txt.Nombre, "", 15) + " : " + Txt.Text)
                PrintLine(1, "")
            End If
        Next
        For Lista_Texto = 1 To Tot_Grids      'Ya se ampliarán a la lista de textos
            Crear_Cabecera = True
            ' The grid named CSS is never searched.
            If Grid(Lista_Texto).Nombre = "CSS" Then
                Crear_Cabecera = False
            End If
            If Crear_Cabecera Then

                'Abrimos la lista
                Grid(Lista_Texto).CurrentRowIndex = 0

                For Fila = 0 To GridDs(Lista_Texto).Tables(0).Rows.Count - 1

                    ' Edita_linea runs for each row, and the current row index is kept equal to
                    ' Fila by the increment at the end of the row loop.
                    Edita_linea(Lista_Texto)

                    'Puede haber mas de un texto coincidente pero se pone el mismo nombre
                    For Col = 0 To GridDs(Lista_Texto).Tables(0).Columns.Count - 1
                        If InStr(Cadena(GridDs(Lista_Texto).Tables(0).Rows(Fila).Item(Col)), Texto) > 0 Then
                            Fi = "### Lista(" + Trim(Grid(Lista_Texto).Nombre) + ") [" + Clave_Txt_Grid_Textos(Lista_Texto) + " " + GridDs(Lista_Texto).Tables(0).Columns(Col).ColumnName + "] "
                            ' Values over 200 characters are split by Get_Partes, and only the
                            ' matching parts are written, counting from index 1.
                            If Len(GridDs(Lista_Texto).Tables(0).Rows(Fila).Item(Col)) > 200 Then
                                Auxstr = Get_Partes(GridDs(Lista_Texto).Tables(0).Rows(Fila).Item(Col))
                                For Linea = 1 To UBound(Auxstr)
                                    If InStr(Auxstr(Linea), Texto) > 0 Then
                                        PrintLine(1, Fi + " : ...(" + Auxstr(Linea) + ")...")
                                        PrintLine(1, "")
                                    Else
                                        ' A part that misses the exact text is retried with the
                                        ' outer parentheses removed. For example, "(IMP)" and
                                        ' "(IMP" both become "IMP".
                                        Para_Not = Texto
                                        If Mid(Para_Not, 1, 1) = "(" And Mid(Para_Not, Len(Para_Not), 1) = ")" Then
                                            Para_Not = Mid(Para_Not, 2, Len(Para_Not) - 2)
                                        Else
                                            If Mid(Para_Not, 1, 1) = "(" Then
                                                Para_Not = Mid(Para_Not, 2, Len(Para_Not))
                                            End If
                                            If Len(Para_Not) > 0 AndAlso Mid(Para_Not, Len(Para_Not), 1) = ")" Then
                                                Para_Not = Mid(Para_Not, 1, Len(Para_Not) - 1)
                                            End If
                                        End If
                                        If InStr(Auxstr(Linea), Para_Not) > 0 Then
                                            PrintLine(1, Fi + " : ..." + Auxstr(Linea) + "...")
                                        End If
                                    End If
                                Next
                            Else
                                PrintLine(1, Fi + Trim(GridDs(Lista_Texto).Tables(0).Columns(Col).ColumnName) + " : " & GridDs(Lista_Texto).Tables(0).Rows(Fila).Item(Col))
                                PrintLine(1, "")
                            End If
                        End If
                    Next

                    Grid(Lista_Texto).CurrentRowIndex += 1
                Next
            End If
        Next


        ' Afterwards every grid is returned to row 0 and that row is edited again, whatever row
        ' was current before the search.
        For Lista_Texto = 1 To Tot_Grids
            Grid(Lista_Texto).CurrentRowIndex = 0
            Edita_linea(Lista_Texto)
        Next

        Finally
            FileClose(1)
        End Try
        Shell("NOTEPAD " + WsofysPath + "\WTEXTO_" + Fecha_Hora + ".TXT", AppWinStyle.MaximizedFocus)
    End Sub
#End Region

    ''' <summary>
    ''' Replaces Texto1 with Texto2 in every editable free text and in the grid rows that contain
    ''' it. Each changed row is saved, or cancelled if saving fails.
    ''' </summary>
    Private Sub Cambia_Texto(ByVal Texto1 As String, ByVal Texto2 As String)
        Dim Txt As MiTextbox
        Dim Col As Short
        Dim Fila As Short
        Dim Con2 As Short
        Dim Lis As MiDataGrid
        Dim Primera As Boolean
        Dim Lista_Texto As Short

        For Col = 0 To Campos.Columns.Count - 1
            Txt = MTxt(Col)
            ' Read-only texts and grid-bound texts are left out here. Grid values are handled row
            ' by row below.
            If Txt.ReadOnly = False And Txt.Lis = "" And _
               InStr(Txt.Text, Texto1) > 0 Then   'Ya se verán en el Grid
                Txt.Text = Replace(Txt.Text, Texto1, Texto2)
            End If
        Next Col
        For Lista_Texto = 1 To Tot_Grids      'Ya se ampliarán a la lista de textos
            Grid(Lista_Texto).CurrentRowIndex = 0
            For Fila = 0 To GridDs(Lista_Texto).Tables(0).Rows.Count - 1
                Primera = False
                For Col = 0 To GridDs(Lista_Texto).Tables(0).Columns.Count - 1
                    If InStr(Cadena(GridDs(Lista_Texto).Tables(0).Rows(Fila).Item(Col)), Texto1) > 0 Then
                        ' Edita_linea is called once per row, on the first matching column only.
                        If Not Primera Then
                            Edita_linea(Lista_Texto)
                            Primera = True
                        End If
                        ' The replacement is done in the text control named after the column, not
                        ' in the dataset cell.
                        Txt = Texto(GridDs(Lista_Texto).Tables(0).Columns(Col).ColumnName)
                        If Not Txt.ReadOnly Then
                            Txt.Text = Replace(Txt.Text, Texto1, Texto2)
                        End If
                    End If
                Next
                If Primera Then
                    ' When Graba_Detalle returns False, Cancela_Detalle undoes the row edit so the
                    ' next row starts clean.
                    If Not Graba_Detalle(Lista_Texto, True, True) Then
                        Cancela_Detalle(Lista_Texto, "")
                    End If
                End If
                Grid(Lista_Texto).CurrentRowIndex += 1
            Next
        Next
        ' As in Busca_Texto, every grid ends positioned on row 0.
        For Lista_Texto = 1 To Tot_Grids
            Grid(Lista_Texto).CurrentRowIndex = 0
            Edita_linea(Lista_Texto)
        Next
    End Sub

#Region "Copiar o Borrar una pantalla"
    Private Sub Borra_Pcl(ByVal Codigo As String)

        'No borramos los cobros o pagos a cuenta
        If Not SqlServer AndAlso IsNumeric(Codigo) Then
            ' The code is concatenated unquoted, so only numeric codes reach the statement, and
            ' nothing runs on SQL Server.
            Sql("DELETE FROM PCL WHERE CLIPCL = " + Codigo, Cnn, False, True)
        End If
    End Sub

    Private Sub Borra_Ppl(ByVal Codigo As String)
        If Not SqlServer AndAlso IsNumeric(Codigo) Then
            Sql("DELETE FROM PPL WHERE PROPPL = " + Codigo, Cnn, False, True)
        End If
    End Sub

    Private Sub Borra_Pal(ByVal Codigo As String)
        If Not SqlServer Then
            ' Article keys are strings, so the code is quoted with its single quotes doubled.
            Sql("DELETE FROM PAL WHERE ARTPAL = '" + Replace(Codigo, "'", "''") + "'", Cnn, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Prompts for source and target screens and file names, plus up to three extra from/to
    ''' replacements, then calls Copiar_Pantalla with all three flags False.
    ''' </summary>
    Public Sub Copiar_Una_Pantalla() 'Viene de Scr_Customize y MenuPrincipal 17/1/2dd11
        Dim Pant_Inicial As String
        Dim Pantalla_Inicial As String
        Dim Pantalla_Final As String
        Dim Nombre_Inicial As String 'Se usará en proceso antiguo 31/10/2011
        Dim Nombre_Final As String
        Dim Ncampo1, Ncampo1_val As String
        Dim Ncampo2, Ncampo2_val As String
        Dim Ncampo3, Ncampo3_val As String

        MsgBox("AVISO, LA PANTALLA FINAL SE BORRARÁ POR COMPLETO")

        Pantalla_Inicial = InputBox("PANTALLA INICIAL:")

        Nombre_Inicial = InputBox("NOMBRE DEL FICHERO INICIAL:")

        Pantalla_Final = InputBox("PANTALLA FINAL:")
        ' A target screen name longer than 10 characters stops the process before any further
        ' prompt.
        If Len(Pantalla_Final) > 10 Then
            MsgBox("La pantalla final tiene que tener máximo 10 caracteres")
        Else

            Nombre_Final = InputBox("NOMBRE DEL FICHERO FINAL:")
            Ncampo1 = InputBox("1.-CAMBIO ADICIONAL DE :")
            Ncampo1_val = InputBox("1.-CAMBIO ADICIONAL POR :")
            Ncampo2 = InputBox("2.-CAMBIO ADICIONAL DE :")
            Ncampo2_val = InputBox("2.-CAMBIO ADICIONAL POR :")
            Ncampo3 = InputBox("3.-CAMBIO ADICIONAL DE :")
            Ncampo3_val = InputBox("3.-CAMBIO ADICIONAL POR :")

            Rarena()
            ' The copy runs between Rarena and Rnormal. The user is told to restart because the
            ' new screen is not active until then.
            Copiar_Pantalla(Pantalla_Inicial, Nombre_Inicial, Pantalla_Final, Nombre_Final, False, False, False, Ncampo1, Ncampo1_val, Ncampo2, Ncampo2_val, Ncampo3, Ncampo3_val)

            Rnormal()
            MsgBox("PROCESO FINALIZADO. DEBERÁ SALIR DE LA APLICACIÓN PARA PODER ACTIVAR LA NUEVA PANTALLA")
        End If
    End Sub


#End Region

End Class
