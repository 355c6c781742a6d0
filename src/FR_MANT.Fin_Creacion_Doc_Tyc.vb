' Finishes, prints and checks Tyc documents and grid setups on the FR_MANT form.
' Fin_creacion_doc_Tyc recomputes totals through Actualiza_Totales_Doc_Tyc, may store a new
' payment method in CFC (formatted by Numero_Sql), recomputes again, and may move a negative
' invoice to series "R". Imprime_doc_Tyc builds a report filter, and Grid_Config_Ok checks a grid
' against its Texto definitions, warning by message box.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Public Function Fin_creacion_doc_Tyc(ByVal Eor_Fac As String, ByVal Cdc As String, ByVal Doc As String, ByVal Tip As String, ByVal Ser As String,
                                         ByVal Num As String, ByVal Vd3 As Double, ByVal SumaPortes As Double) As DataRow
        ' Emp is the column suffix for the party's table: CLI for "E" documents and PRO for all
        ' others.
        Dim Emp As String
        If Eor_Fac = "E" Then
            Emp = "CLI"
        Else
            Emp = "PRO"
        End If
        Dim Fila As DataRow
        ' Totals come first because the TOT, CLI/PRO, DOC, TIP and NUM columns (suffixed by Cdc)
        ' drive every later step.
        Fila = Actualiza_Totales_Doc_Tyc(Eor_Fac, Doc, Tip, Ser, Num, Vd3, SumaPortes, False)
        Dim Ok As Boolean
        Dim Ds As DataSet
        If Eor_Fac = "E" Then
            Ds = Get_Cli(Ok, Fila("CLI" & Cdc), "*", False)
        Else
            Ds = Get_Pro(Ok, Fila("PRO" & Cdc), "*", False)
        End If

        'SI VENTA Y ES FACTURA CON IMPORTE POSITIVO Y LA FORMA DE PAGO ES VENCIMIENTOS ... ACTUALIZAR AQUI EN EL TEMPLATE 3
        If Eor_Fac = "E" And Doc = "FAC" Then
            If CBool(Fila("TOT" & Cdc) > 0 And Not Nada(Ds.Tables(0).Rows(0)("IM1FPA" & Emp), True) And Not Nada(Ds.Tables(0).Rows(0)("CODFP1" & Emp), True)) Then
                ' First band: the total must lie between IM1FPA and IM2FPA, and an IM2FPA of zero
                ' means no upper limit. With 100 and 500, a total of 300 gets CODFP1, while 600
                ' skips this step.
                If CBool(Fila("TOT" & Cdc) >= Valor_00(Ds.Tables(0).Rows(0)("IM1FPA" & Emp)) And (Fila("TOT" & Cdc) <= Valor_00(Ds.Tables(0).Rows(0)("IM2FPA" & Emp)) Or Valor_00(Ds.Tables(0).Rows(0)("IM2FPA" & Emp)) = 0)) Then
                    Fila("FPA" & Cdc) = Ds.Tables(0).Rows(0)("CODFP1" & Emp)
                    ' Doubling quotes and using Numero_Sql keep the statement valid; recomputing
                    ' afterwards makes Fila reflect the stored payment method.
                    Dim Sql As String = "UPDATE CFC SET FPACFC = " & Numero_Sql(Fila("FPA" & Cdc)) & " WHERE DOCCFC = '" & Doc.Replace("'", "''") & "' AND TIPCFC = '" & Tip.Replace("'", "''") & "' AND NUMCFC = " & Numero_Sql(Num)
                    Datos.Sql(Sql, "", False, True)
                    Fila = Actualiza_Totales_Doc_Tyc(Eor_Fac, Doc, Tip, Ser, Num, Vd3, SumaPortes, False)
                End If
                ' This band runs after the first and on the refreshed total, so it wins on
                ' overlap. With IM2FPA 500, a total of exactly 500 gets CODFP1 and then CODFP2.
                If Not Nada(Ds.Tables(0).Rows(0)("IM2FPA" & Emp), True) And Not Nada(Ds.Tables(0).Rows(0)("CODFP2" & Emp), True) Then
                    If Fila("TOT" & Cdc) >= Valor_00(Ds.Tables(0).Rows(0)("IM2FPA" & Emp)) Then
                        Fila("FPA" & Cdc) = Ds.Tables(0).Rows(0)("CODFP2" & Emp)
                        Dim Sql As String = "UPDATE CFC SET FPACFC = " & Numero_Sql(Fila("FPA" & Cdc)) & " WHERE DOCCFC = '" & Doc.Replace("'", "''") & "' AND TIPCFC = '" & Tip.Replace("'", "''") & "' AND NUMCFC = " & Numero_Sql(Num)
                        Datos.Sql(Sql, "", False, True)
                        Fila = Actualiza_Totales_Doc_Tyc(Eor_Fac, Doc, Tip, Ser, Num, Vd3, SumaPortes, False)
                    End If
                End If
            End If
        End If

        'SI ES UNA FACTURA Y SU IMPORTE ES NEGATIVO SE PREGUNTA QUE SI QUIERE PASARLA A SERIE DE RECTIFICATIVA
        If CBool(Doc = "FAC" And Fila("TOT" & Cdc) < 0) Then
            Dim Opc As Boolean = False
            ' S always moves the invoice and N and X never do, none of them asking; any other
            ' value asks the user with No as the default.
            Select Case Par("FAC-RECTIF")
                Case "S"
                    Opc = True
                Case "N"
                    Opc = False
                Case "X"
                Case Else
                    If (MsgBoxResult.Yes = MsgBox("AVISO : El documento " & Fila("DOC" & Cdc) & "-" & Fila("TIP" & Cdc) & "-" & Fila("NUM" & Cdc) & " es negativo. ¿Desea pasarlo a la serie de facturas rectificativas?" & vbCr &
                                     "Modifique el parámetro FAC-RECTIF para que no salga esta pregunta", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2)) Then
                        Opc = True
                    End If
            End Select
            If Opc Then
                ' Fila is returned as read before this series change.
                Cambia_Serie_Tyc(Eor_Fac, Fila("DOC" & Cdc), Fila("TIP" & Cdc), Fila("SER" & Cdc), Fila("NUM" & Cdc), "R", 0, 0)
                MsgBox("Vaya a selección de facturas para el listado de las rectificativas")
            End If
        End If
        Return Fila
    End Function


    ''' <summary>
    ''' Uses a dot decimal separator whatever the culture, so 12.5 gives "12.5", not "12,5";
    ''' Convert.ToDecimal throws on DBNull or non-numeric text.
    ''' </summary>
    Private Shared Function Numero_Sql(ByVal Valor As Object) As String
        Return Convert.ToDecimal(Valor, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    'Procedimiento que controla la impresión de documentos de Tyc. Projecto 3
    Private Sub Imprime_doc_Tyc(ByVal Cdc As String, ByVal Ser As String, ByVal Doc As String, ByVal Num_Ini As Double, ByVal Num_Fin As Double, ByVal Tipo As String, ByVal Eor As String)
        Dim Filtro As String
        ' Series, document and type become text conditions passed through Quita_and, and the
        ' number range is added as a numeric condition. Str puts a space before non-negative
        ' numbers, so 1 to 20 gives " 1: 20".
        Filtro = Quita_and(Construct(Ser, "{" & Cdc & ".SER" & Cdc & "}", "A", True) & Construct(Doc, "{" & Cdc & ".DOC" & Cdc & "}", "A", True) & Construct(Tipo, "{" & Cdc & ".TIP" & Cdc & "}", "A", True)) & Construct(Str(Num_Ini) & ":" & Str(Num_Fin), "{" & Cdc & ".NUM" & Cdc & "}", "N", True)

        ' The same filter is passed twice; Listados_Cdctc gives the report and the COPIAS text
        ' gives the copy count.
        Imprimir(Listados_Cdctc(Doc, Tipo, "S", Eor), Filtro, Filtro, "", "", TextoText("COPIAS"), True)
    End Sub

    Private Function Grid_Config_Ok(Num_Grid As Short) As Boolean
        ' Nothing sets the result to False, so problems surface only as message boxes.
        Grid_Config_Ok = True

        Dim Campos_Aux_Esp() As String = Get_Campos(Grid(Num_Grid).Con)
        Dim Q_Aux As Short

        ' Only every second Get_Campos entry, from index 1, is checked as a field name.
        For Q_Aux = 1 To UBound(Campos_Aux_Esp) Step 2
            If Existe_Texto(Campos_Aux_Esp(Q_Aux)) Then
                If Texto(Campos_Aux_Esp(Q_Aux)).Lis <> Grid(Num_Grid).Nombre And Grid(Num_Grid).Fic <> "" Then
                    If Clv.Tables(Grid(Num_Grid).Fic).Columns.IndexOf(Campos_Aux_Esp(Q_Aux)) <> -1 Then ' Salta aviso si el campo es de ficheros abiertos.
                        If Grid(Num_Grid).Ins <> "X" Then
                            MsgBox("AVISO: El texto " & Texto(Campos_Aux_Esp(Q_Aux)).Nombre & " debe pertenecer a la lista " & Grid(Num_Grid).Nombre & vbCr & "Ponga X en la casilla Ins de la lista para que sea una lista desconectada (no modificable)", MsgBoxStyle.Critical)
                        End If
                    End If
                End If
            End If
        Next

        ' For an editable grid with Ins not X, every column of its Clv table needs a Texto in this
        ' list.
        If Grid(Num_Grid).Fic <> "" Then
            If Grid(Num_Grid).Ins <> "X" And Grid_Editable(Num_Grid) Then
                For Q_Aux = 0 To Clv.Tables(Grid(Num_Grid).Fic).Columns.Count - 1
                    If Not Existe_Texto(Clv.Tables(Grid(Num_Grid).Fic).Columns(Q_Aux).ColumnName) Then
                        MsgBox("AVISO: El texto " & Clv.Tables(Grid(Num_Grid).Fic).Columns(Q_Aux).ColumnName & " debe existir y pertenecer a la lista " & Grid(Num_Grid).Nombre & vbCr & "Ponga X en la casilla Ins de la lista para que sea una lista desconectada (no modificable)")
                    Else
                        If Texto(Clv.Tables(Grid(Num_Grid).Fic).Columns(Q_Aux).ColumnName).Lis <> Grid(Num_Grid).Nombre Then
                            MsgBox("AVISO: El texto " & Clv.Tables(Grid(Num_Grid).Fic).Columns(Q_Aux).ColumnName & " debe pertenecer a la lista " & Grid(Num_Grid).Nombre & vbCr & "Ponga X en la casilla Ins de la lista para que sea una lista desconectada (no modificable)")
                        End If
                    End If
                Next
            End If
        End If
    End Function

End Class
