' Converts pending orders from one type code to the other, and fills supplier invoice data into
' CARTRA rows. Each conversion method reads pending headers of the source type from CPC or CPP,
' copies each one into a new header with the target type and a fresh number from Contador_Acu, and
' saves it with Graba. It then moves the detail lines (DPC or DPP) onto the new header, recomputes
' totals for the old and the new header, and marks the old header as done. Actualiza_Cargocan
' copies the date and number of a matching CFC invoice into each CARTRA row that needs one.
' Txt_Sql escapes every value spliced into a SQL text literal.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Cambia_Tipo_Pedido_Cliente_01(ByVal Fecha As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String)
        Dim tbl_c As DataSet
        Dim row_c_c, row_d_c As DataRow
        Dim i_cp As Integer
        Dim Cli_Anul As Boolean
        Dim whe_cpc As String
        Dim pasado As Integer

        pasado = 0
        whe_cpc = ""

        ' The date filter is added on its own; document, type and number are added together as
        ' soon as any one of them is given.
        If Not Nada(Fecha, False) Then
            whe_cpc += Construct(Fecha, "FECCPC", "F", False)
        End If
        If Not Nada(Doc, False) Or Not Nada(Tip, False) Or Not Nada(Num, False) Then
            whe_cpc += Construct(Doc, "DOCCPC", "A", False) +
                Construct(Tip, "TIPCPC", "A", False) +
                Construct(Num, "NUMCPC", "N", False)
        End If
        ' Only pending ('P') client headers of type '0' are read; every converted header is set to
        ' 'X' at the end of the loop, so running this again does not convert it twice.
        tbl_c = Sel("SELECT * FROM CPC WHERE ESTCPC = 'P' AND TIPCPC = '0' " & whe_cpc, "", "", False, False, "", "", False)
        For Each row_c_c In tbl_c.Tables(0).Rows
            pasado = pasado + 1
            row_d_c = New_row("CPC")
            ' Copies by column index over the new row's columns, so the SELECT * result must have
            ' the same columns in the same order as the CPC row from New_row.
            For i_cp = 0 To row_d_c.Table.Columns.Count - 1
                row_d_c(i_cp) = row_c_c(i_cp)
            Next
            row_d_c.Item("TIPCPC") = "1"
            ' The new header gets its own number here; the old NUMCPC is still needed below to
            ' find the lines and to mark the old header.
            row_d_c.Item("NUMCPC") = Contador_Acu(Cli_Anul, "", "G", 11, "", "", "", "", "", "", "")
            Get_Cli(Cli_Anul, CStr(row_c_c.Item("CLICPC")), "*", False)
            row_d_c.Item("IVACPC") = "N"
            row_d_c.Item("REQCPC") = "N"
            Graba("CPC", row_d_c, "A", "", False, "", "", "", "", "")
            ' Moves the lines onto the new header and puts the old order number in front of the
            ' line text; for old number 123 and text 'abc' the result is '123abc', and ISNULL
            ' keeps a null text from making the whole value null.
            Sql("UPDATE DPC SET TIPDPC = '1', CDCDPC = " & row_d_c.Item("NUMCPC") & ", TEXDPC = '" & Txt_Sql(row_c_c.Item("NUMCPC")) & "' + ISNULL(TEXDPC,'') WHERE DOCDPC = '" & Txt_Sql(row_c_c.Item("DOCCPC")) & "' AND TIPDPC = '" & Txt_Sql(row_c_c.Item("TIPCPC")) & "' AND CDCDPC = " & row_c_c.Item("NUMCPC"), "", False, True)
            ' Totals are recomputed only after the lines have moved, so the old header is totalled
            ' without them and the new header with them.
            Actualiza_Totales_Doc("E", CStr(row_c_c.Item("DOCCPC")), CStr(row_c_c.Item("TIPCPC")), CStr(row_c_c.Item("NUMCPC")), -1, No_Hagas_Activated, True)
            Actualiza_Totales_Doc("E", CStr(row_d_c.Item("DOCCPC")), CStr(row_d_c.Item("TIPCPC")), CStr(row_d_c.Item("NUMCPC")), -1, No_Hagas_Activated, True)
            ' Links the old header to the new number through NRECPP/NRECPC and sets it to 'X',
            ' which removes it from the pending selection.
            Sql("UPDATE CPC SET TXTCPC = 'PASADO', NRECPC = '" & Txt_Sql(row_d_c.Item("NUMCPC")) & "', ESTCPC = 'X' WHERE DOCCPC = '" & Txt_Sql(row_c_c.Item("DOCCPC")) & "' AND TIPCPC = '" & Txt_Sql(row_c_c.Item("TIPCPC")) & "' AND NUMCPC = " & row_c_c.Item("NUMCPC"), "", False, True)
        Next
        ' The count message appears only for interactive runs, not when Ejecutando_Tarea is set.
        If Not Ejecutando_Tarea Then
            MsgBox("Se ha convertido " & pasado & " Pedidos")
        End If
    End Sub

    Private Sub Cambia_Tipo_Pedido_Proveedor_10(ByVal Fecha As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String)
        Dim tbl_c, tbl_d_cp As DataSet
        Dim row_c_c, row_d_c As DataRow
        Dim i_cp As Integer
        Dim Cli_Anul As Boolean
        Dim whe_cpp As String
        Dim pasado As Integer

        pasado = 0
        whe_cpp = ""

        If Not Nada(Fecha, False) Then
            whe_cpp += Construct(Fecha, "FECCPP", "F", False)
        End If
        If Not Nada(Doc, False) Or Not Nada(Tip, False) Or Not Nada(Num, False) Then
            whe_cpp += Construct(Doc, "DOCCPP", "A", False) +
                Construct(Tip, "TIPCPP", "A", False) +
                Construct(Num, "NUMCPP", "N", False)
        End If
        ' Reverse direction for suppliers: pending type '1' headers become type '0'.
        tbl_c = Sel("SELECT * FROM CPP WHERE ESTCPP = 'P' AND TIPCPP = '1' " & whe_cpp, "", "", False, False, "", "", False)
        For Each row_c_c In tbl_c.Tables(0).Rows
            pasado = pasado + 1
            row_d_c = New_row("CPP")
            For i_cp = 0 To row_d_c.Table.Columns.Count - 1
                row_d_c(i_cp) = row_c_c(i_cp)
            Next
            row_d_c.Item("TIPCPP") = "0"
            ' The supplier row is needed for the VAT flags copied below.
            tbl_d_cp = Get_Pro(Cli_Anul, CStr(row_c_c.Item("PROCPP")), "*", False)
            ' If Get_Pro returns no rows, the order is left pending and is not counted.
            If tbl_d_cp.Tables(0).Rows.Count = 0 Then
                pasado = pasado - 1
                Continue For
            End If
            ' The counter is read only after the supplier check, so a skipped order uses no
            ' number.
            row_d_c.Item("NUMCPP") = Contador_Acu(Cli_Anul, "", "G", 7, "", "", "", "", "", "", "")
            ' Unlike the type '1' conversions, the IVA and REQ flags come from the supplier's
            ' first row instead of being set to "N".
            row_d_c.Item("IVACPP") = tbl_d_cp.Tables(0).Rows(0).Item("IVAPRO")
            row_d_c.Item("REQCPP") = tbl_d_cp.Tables(0).Rows(0).Item("REQPRO")
            Graba("CPP", row_d_c, "A", "", False, "", "", "", "", "")
            ' Only the type and header number of the lines change here; the line text is left
            ' unchanged, unlike the client conversion.
            Sql("UPDATE DPP SET TIPDPP = '0', CDPDPP = " & row_d_c.Item("NUMCPP") & " WHERE DOCDPP = '" & Txt_Sql(row_c_c.Item("DOCCPP")) & "' AND TIPDPP = '" & Txt_Sql(row_c_c.Item("TIPCPP")) & "' AND CDPDPP = " & row_c_c.Item("NUMCPP"), "", False, True)
            Actualiza_Totales_Doc("R", CStr(row_c_c.Item("DOCCPP")), CStr(row_c_c.Item("TIPCPP")), CStr(row_c_c.Item("NUMCPP")), -1, No_Hagas_Activated, True)
            Actualiza_Totales_Doc("R", CStr(row_d_c.Item("DOCCPP")), CStr(row_d_c.Item("TIPCPP")), CStr(row_d_c.Item("NUMCPP")), -1, No_Hagas_Activated, True)
            Sql("UPDATE CPP SET TXTCPP = 'PASADO', NRECPP = '" & Txt_Sql(row_d_c.Item("NUMCPP")) & "', ESTCPP = 'X' WHERE DOCCPP = '" & Txt_Sql(row_c_c.Item("DOCCPP")) & "' AND TIPCPP = '" & Txt_Sql(row_c_c.Item("TIPCPP")) & "' AND NUMCPP = " & row_c_c.Item("NUMCPP"), "", False, True)
        Next
        If Not Ejecutando_Tarea Then
            MsgBox("Se ha convertido " & pasado & " Pedidos")
        End If
    End Sub

    Private Sub Cambia_Tipo_Pedido_Proveedor_01(ByVal Fecha As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String)
        Dim tbl_c As DataSet
        Dim row_c_c, row_d_c As DataRow
        Dim i_cp As Integer
        Dim Cli_Anul As Boolean
        Dim whe_cpp As String
        Dim pasado As Integer

        pasado = 0
        whe_cpp = ""

        If Not Nada(Fecha, False) Then
            whe_cpp += Construct(Fecha, "FECCPP", "F", False)
        End If
        If Not Nada(Doc, False) Or Not Nada(Tip, False) Or Not Nada(Num, False) Then
            whe_cpp += Construct(Doc, "DOCCPP", "A", False) +
                Construct(Tip, "TIPCPP", "A", False) +
                Construct(Num, "NUMCPP", "N", False)
        End If
        ' Supplier headers of type '0' become type '1', with counter 17 and both VAT flags set to
        ' "N".
        tbl_c = Sel("SELECT * FROM CPP WHERE ESTCPP = 'P' AND TIPCPP = '0' " & whe_cpp, "", "", False, False, "", "", False)
        For Each row_c_c In tbl_c.Tables(0).Rows
            pasado = pasado + 1
            row_d_c = New_row("CPP")
            For i_cp = 0 To row_d_c.Table.Columns.Count - 1
                row_d_c(i_cp) = row_c_c(i_cp)
            Next
            row_d_c.Item("TIPCPP") = "1"
            row_d_c.Item("NUMCPP") = Contador_Acu(Cli_Anul, "", "G", 17, "", "", "", "", "", "", "")
            Get_Pro(Cli_Anul, CStr(row_c_c.Item("PROCPP")), "*", False)
            row_d_c.Item("IVACPP") = "N"
            row_d_c.Item("REQCPP") = "N"
            Graba("CPP", row_d_c, "A", "", False, "", "", "", "", "")
            Sql("UPDATE DPP SET TIPDPP = '1', CDPDPP = " & row_d_c.Item("NUMCPP") & " WHERE DOCDPP = '" & Txt_Sql(row_c_c.Item("DOCCPP")) & "' AND TIPDPP = '" & Txt_Sql(row_c_c.Item("TIPCPP")) & "' AND CDPDPP = " & row_c_c.Item("NUMCPP"), "", False, True)
            Actualiza_Totales_Doc("R", CStr(row_c_c.Item("DOCCPP")), CStr(row_c_c.Item("TIPCPP")), CStr(row_c_c.Item("NUMCPP")), -1, No_Hagas_Activated, True)
            Actualiza_Totales_Doc("R", CStr(row_d_c.Item("DOCCPP")), CStr(row_d_c.Item("TIPCPP")), CStr(row_d_c.Item("NUMCPP")), -1, No_Hagas_Activated, True)
            Sql("UPDATE CPP SET TXTCPP = 'PASADO', NRECPP = '" & Txt_Sql(row_d_c.Item("NUMCPP")) & "', ESTCPP = 'X' WHERE DOCCPP = '" & Txt_Sql(row_c_c.Item("DOCCPP")) & "' AND TIPCPP = '" & Txt_Sql(row_c_c.Item("TIPCPP")) & "' AND NUMCPP = " & row_c_c.Item("NUMCPP"), "", False, True)
        Next
        If Not Ejecutando_Tarea Then
            MsgBox("Se ha convertido " & pasado & " Pedidos")
        End If
    End Sub

    Private Sub Actualiza_Cargocan()
        Dim Tbl As DataSet
        Dim Tbl_fra As DataSet
        Dim Rw As DataRow
        Dim Cta_Existe As Boolean

        ' MsgBox returns 6 for Yes; No is the default button, so pressing Enter ends the process.
        If CShort(MsgBox("ACTUALIZAR NÚMEROS DE FACTURA ", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "¿ DESEA CONTINUAR ?")) <> 6 Then Exit Sub

        Tbl = Sel("SELECT * FROM CARTRA ", "", Cnn, False, False, "", "", False)
        For Each Rw In Tbl.Tables(0).Rows
            ' Only rows for which Nada returns True on the invoice number go on to the invoice
            ' lookup.
            If Not Nada(Rw.Item("NFACARTRA"), True) Then GoTo Sig
            ' The invoice is found by matching CFC.SRECFC to this row's CODCARTRA.
            Tbl_fra = Sel("SELECT * FROM CFC WHERE SRECFC = '" & Txt_Sql(Rw.Item("CODCARTRA")) & "'", "", "", False, False, "", "", False)
            ' With no matching invoice, the row is left unchanged.
            If Tbl_fra.Tables(0).Rows.Count = 0 Then GoTo Sig
            ' When several invoices match, the first row returned is used.
            Rw.Item("FFACARTRA") = Tbl_fra.Tables(0).Rows(0).Item("FECCFC")
            Rw.Item("NFACARTRA") = Tbl_fra.Tables(0).Rows(0).Item("NUMCFC")
            Cta_Existe = True
            QuitarNulos(Rw, Cta_Existe, False, "")
            Graba("CARTRA", Rw, "", Cnn, False, "", "", "", "", "")
Sig:
        Next
        MsgBox("FIN DEL PROCESO")
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, for example
    ''' O'Neil becomes O''Neil; Convert.ToString turns Nothing or DBNull into an empty string.
    ''' </summary>
    Private Shared Function Txt_Sql(ByVal Valor As Object) As String
        Return Convert.ToString(Valor).Replace("'", "''")
    End Function

End Class
