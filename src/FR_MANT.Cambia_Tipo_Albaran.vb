' Converts pending purchase and sales documents from one type code to another. Each note routine
' selects headers in state 'P' with a fixed source type, plus optional date and
' document/type/number filters. It inserts a copy of each header under a new Contador_Acu number
' with Graba and repoints the detail rows keyed by the old document, type and number to the copy.
' It then recomputes totals for both headers and marks the original 'X' with a link to the copy.
' The order-line routine instead moves one line into a grouped order for the same customer and
' day, creating that order when none is open.
Imports Meltavia.Datos
Imports Meltavia.Version7

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns pending customer notes of type '0' into type '1' records, moving their DAC, CAR and
    ''' COB rows to the copy; Reg counts the headers processed for the closing message.
    ''' </summary>
    Private Sub Cambia_Tipo_Albaran_Cliente_01(ByVal Fecha As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String)
        Dim Path As String
        Dim DS, DS1 As DataSet
        Dim DR, DR2 As DataRow
        Dim Sqlupd As String
        Dim SQLWHERE As String
        Dim SQLCAC As String
        Dim SQLDAC As String
        Dim SQLCAR As String
        Dim SQLCOB As String
        Dim Aux As Long
        Dim c As Integer
        Dim Cta As Boolean
        Dim Reg As Integer = 0
        Dim Cli As String
        Dim Tco As String

        SQLWHERE = ""

        ' The date filter is added on its own, while the document, type and number fragments are
        ' added together as soon as any one of the three is given; all of them follow the fixed
        ' ESTCAC and TIPCAC conditions.
        If Not Nada(Fecha, False) Then SQLWHERE = SQLWHERE & Construct(Fecha, "FECCAC", "F", False)
        If Not Nada(Doc, False) Or Not Nada(Tip, False) Or Not Nada(Num, False) Then
            SQLWHERE = SQLWHERE & Construct(Doc, "DOCCAC", "A", False) & Construct(Tip, "TIPCAC", "A", False) & Construct(Num, "NUMCAC", "N", False)
        End If
        ' Only ESTCAC 'P' headers are picked and the loop ends by setting 'X', so a second run
        ' with the same filters does not convert a note twice.
        SQLCAC = "SELECT * FROM CAC WHERE ESTCAC = 'P' AND TIPCAC = '0' " & SQLWHERE
        DS = Sel(SQLCAC, "", "", False, False, "", "", False)
        For Each DR In DS.Tables(0).Rows  ' Recorremos los albaranes de cliente
            Reg = Reg + 1
            DR2 = New_row("CAC") ' Hacemos una copia del registro
            ' Copying by column index takes the selected row and the New_row row to share the CAC
            ' column order.
            For c = 0 To DR2.Table.Columns.Count - 1
                DR2(c) = DR(c)
            Next
            DR2("TIPCAC") = "1" ' Lo definimos como un ticket de caja
            DR2("NUMCAC") = Contador_Acu(Cta, "", "G", 12, "", "", "", "", "", "", "")  ' buscamos un nuevo numero de registro
            Get_Cli(Cta, CStr(DR("CLICAC")), "*", False)
            DR2("IVACAC") = "N" ' Ponemos los datos para que no de más vueltas
            DR2("REQCAC") = "N" ' Ponemos los datos para que no de más vueltas

            ' The copy is stored before the updates below, so the new number already has a header
            ' when the DAC, CAR and COB rows are pointed at it.
            Graba("CAC", DR2, "A", "", False, "", "", "", "", "")

            ' Detail rows are matched by the original document, type and number. The old number is
            ' prefixed to TEXDAC with no separator, so for note 57 a text "Caja" becomes "57Caja".
            ' ISNULL keeps the prefix when the text is null.
            Sqlupd = "UPDATE DAC SET TIPDAC = '1', CDCDAC = " & DR2("NUMCAC") & ", TEXDAC = '" & Texto_Sql(DR("NUMCAC")) & "' + ISNULL(TEXDAC,'') WHERE DOCDAC = '" & Texto_Sql(DR("DOCCAC")) & "' AND TIPDAC = '" & Texto_Sql(DR("TIPCAC")) & "' AND CDCDAC = " & DR("NUMCAC")
            Sql(Sqlupd, "", False, True)

            ' CAR and COB rows get the same key rewrite, but their text is left unchanged.
            Sqlupd = "UPDATE CAR SET TIPCAR = '1', CDCCAR = " & DR2("NUMCAC") & " WHERE DOCCAR = '" & Texto_Sql(DR("DOCCAC")) & "' AND TIPCAR = '" & Texto_Sql(DR("TIPCAC")) & "' AND CDCCAR = " & DR("NUMCAC")
            Sql(Sqlupd, "", False, True)

            Sqlupd = "UPDATE COB SET TIPCOB = '1', CDCCOB = " & DR2("NUMCAC") & " WHERE DOCCOB = '" & Texto_Sql(DR("DOCCAC")) & "' AND TIPCOB = '" & Texto_Sql(DR("TIPCAC")) & "' AND CDCCOB = " & DR("NUMCAC")
            Sql(Sqlupd, "", False, True)

            ' Totals are recomputed only after the moves, so the original is totalled with no rows
            ' under its key and the copy with all of them.
            Actualiza_Totales_Doc("E", CStr(DR("DOCCAC")), CStr(DR("TIPCAC")), CStr(DR("NUMCAC")), -1, No_Hagas_Activated, True)
            Actualiza_Totales_Doc("E", CStr(DR2("DOCCAC")), CStr(DR2("TIPCAC")), CStr(DR2("NUMCAC")), -1, No_Hagas_Activated, True)

            ' The original is closed last, so a failure in an earlier step leaves it pending;
            ' NRECAC stores the copy's number as the link back to it.
            Sqlupd = "UPDATE CAC SET TXTCAC = 'PASADO', NRECAC = '" & Texto_Sql(DR2("NUMCAC")) & "', ESTCAC = 'X' WHERE DOCCAC = '" & Texto_Sql(DR("DOCCAC")) & "' AND TIPCAC = '" & Texto_Sql(DR("TIPCAC")) & "' AND NUMCAC = " & DR("NUMCAC")
            Sql(Sqlupd, "", False, True)

        Next

        ' While Ejecutando_Tarea is set, no message box is shown.
        If Not Ejecutando_Tarea Then MsgBox("Se ha convertido " & Reg & " albaranes/tickets")

    End Sub

    ''' <summary>
    ''' Works in the reverse direction for supplier notes, turning type '1' headers into type '0'.
    ''' Only DAP rows move, and their text is not altered.
    ''' </summary>
    Private Sub Cambia_Tipo_Albaran_Proveedor_10(ByVal Fecha As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String)
        Dim Path As String
        Dim DS, DS1, DS2 As DataSet
        Dim DR, DR2 As DataRow
        Dim Sqlupd As String
        Dim SQLWHERE As String
        Dim SQLCAP As String
        Dim SQLDAP As String
        Dim Aux As Long
        Dim c As Integer
        Dim Cta As Boolean
        Dim Reg As Integer = 0
        Dim Pro As String
        Dim Tco As String

        SQLWHERE = ""

        If Not Nada(Fecha, False) Then SQLWHERE = SQLWHERE & Construct(Fecha, "FECCAP", "F", False)
        If Not Nada(Doc, False) Or Not Nada(Tip, False) Or Not Nada(Num, False) Then
            SQLWHERE = SQLWHERE & Construct(Doc, "DOCCAP", "A", False) & Construct(Tip, "TIPCAP", "A", False) & Construct(Num, "NUMCAP", "N", False)
        End If
        SQLCAP = "SELECT * FROM CAP WHERE ESTCAP = 'P' AND TIPCAP = '1' " & SQLWHERE
        DS = Sel(SQLCAP, "", "", False, False, "", "", False)
        For Each DR In DS.Tables(0).Rows  ' Recorremos los albaranes de proveedor
            Reg = Reg + 1
            DR2 = New_row("CAP")
            For c = 0 To DR2.Table.Columns.Count - 1
                DR2(c) = DR(c)
            Next
            DR2("TIPCAP") = "0" ' Lo definimos como albaran de proveedor
            DS2 = Get_Pro(Cta, CStr(DR("PROCAP")), "*", False)
            ' The VAT and surcharge flags come from the supplier record here, not "N". If Get_Pro
            ' returns no rows, the note is left pending and is not counted.
            If DS2.Tables(0).Rows.Count = 0 Then
                Reg = Reg - 1
                Continue For
            End If
            ' The number is drawn only after the supplier check, so a skipped note uses up no
            ' counter value.
            DR2("NUMCAP") = Contador_Acu(Cta, "", "G", 8, "", "", "", "", "", "", "")
            DR2("IVACAP") = DS2.Tables(0).Rows(0)("IVAPRO") ' Ponemos los datos para que no de más vueltas
            DR2("REQCAP") = DS2.Tables(0).Rows(0)("REQPRO") ' Ponemos los datos para que no de más vueltas

            Graba("CAP", DR2, "A", "", False, "", "", "", "", "")

            ' Unlike the customer routine, DAP line text is kept as it is.
            Sqlupd = "UPDATE DAP SET TIPDAP = '0', CDPDAP = " & DR2("NUMCAP") & " WHERE DOCDAP = '" & Texto_Sql(DR("DOCCAP")) & "' AND TIPDAP = '" & Texto_Sql(DR("TIPCAP")) & "' AND CDPDAP = " & DR("NUMCAP")
            Sql(Sqlupd, "", False, True)

            ' Both headers are recalculated after their lines have moved, as in the customer
            ' routine.
            Actualiza_Totales_Doc("R", CStr(DR("DOCCAP")), CStr(DR("TIPCAP")), CStr(DR("NUMCAP")), -1, No_Hagas_Activated, True)
            Actualiza_Totales_Doc("R", CStr(DR2("DOCCAP")), CStr(DR2("TIPCAP")), CStr(DR2("NUMCAP")), -1, No_Hagas_Activated, True)

            ' Setting 'X' removes the note from the ESTCAP 'P' selection on later runs.
            Sqlupd = "UPDATE CAP SET TXTCAP = 'PASADO', NRECAP = '" & Texto_Sql(DR2("NUMCAP")) & "', ESTCAP = 'X' WHERE DOCCAP = '" & Texto_Sql(DR("DOCCAP")) & "' AND TIPCAP = '" & Texto_Sql(DR("TIPCAP")) & "' AND NUMCAP = " & DR("NUMCAP")
            Sql(Sqlupd, "", False, True)
        Next

        If Not Ejecutando_Tarea Then MsgBox("Se ha convertido " & Reg & " albaranes")

    End Sub

    ''' <summary>
    ''' Turns supplier notes of type '0' into type '1'. The steps match the previous routine, except
    ''' that VAT and surcharge are forced to 'N' and every selected note is converted.
    ''' </summary>
    Private Sub Cambia_Tipo_Albaran_Proveedor_01(ByVal Fecha As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String)
        Dim Path As String
        Dim DS, DS1 As DataSet
        Dim DR, DR2 As DataRow
        Dim Sqlupd As String
        Dim SQLWHERE As String
        Dim SQLCAP As String
        Dim SQLDAP As String
        Dim Aux As Long
        Dim c As Integer
        Dim Cta As Boolean
        Dim Reg As Integer = 0
        Dim Pro As String
        Dim Tco As String

        SQLWHERE = ""

        If Not Nada(Fecha, False) Then SQLWHERE = SQLWHERE & Construct(Fecha, "FECCAP", "F", False)
        If Not Nada(Doc, False) Or Not Nada(Tip, False) Or Not Nada(Num, False) Then
            SQLWHERE = SQLWHERE & Construct(Doc, "DOCCAP", "A", False) & Construct(Tip, "TIPCAP", "A", False) & Construct(Num, "NUMCAP", "N", False)
        End If
        SQLCAP = "SELECT * FROM CAP WHERE ESTCAP = 'P' AND TIPCAP = '0' " & SQLWHERE
        DS = Sel(SQLCAP, "", "", False, False, "", "", False)
        For Each DR In DS.Tables(0).Rows  ' Recorremos los albaranes de proveedor
            Reg = Reg + 1
            DR2 = New_row("CAP") ' Hacemos una copia del registro
            For c = 0 To DR2.Table.Columns.Count - 1
                DR2(c) = DR(c)
            Next
            DR2("TIPCAP") = "1" ' Lo definimos como factura proveedor
            DR2("NUMCAP") = Contador_Acu(Cta, "", "G", 18, "", "", "", "", "", "", "")  ' buscamos un nuevo numero de registro
            Get_Pro(Cta, CStr(DR("PROCAP")), "*", False)
            DR2("IVACAP") = "N" ' Ponemos los datos para que no de más vueltas
            DR2("REQCAP") = "N" ' Ponemos los datos para que no de más vueltas

            Graba("CAP", DR2, "A", "", False, "", "", "", "", "")

            ' DAP rows follow the note to its new type and number, and their text stays unchanged.
            Sqlupd = "UPDATE DAP SET TIPDAP = '1', CDPDAP = " & DR2("NUMCAP") & " WHERE DOCDAP = '" & Texto_Sql(DR("DOCCAP")) & "' AND TIPDAP = '" & Texto_Sql(DR("TIPCAP")) & "' AND CDPDAP = " & DR("NUMCAP")
            Sql(Sqlupd, "", False, True)

            Actualiza_Totales_Doc("R", CStr(DR("DOCCAP")), CStr(DR("TIPCAP")), CStr(DR("NUMCAP")), -1, No_Hagas_Activated, True)
            Actualiza_Totales_Doc("R", CStr(DR2("DOCCAP")), CStr(DR2("TIPCAP")), CStr(DR2("NUMCAP")), -1, No_Hagas_Activated, True)

            ' The original is closed only after its lines and totals have been handled.
            Sqlupd = "UPDATE CAP SET TXTCAP = 'PASADO', NRECAP = '" & Texto_Sql(DR2("NUMCAP")) & "', ESTCAP = 'X' WHERE DOCCAP = '" & Texto_Sql(DR("DOCCAP")) & "' AND TIPCAP = '" & Texto_Sql(DR("TIPCAP")) & "' AND NUMCAP = " & DR("NUMCAP")
            Sql(Sqlupd, "", False, True)
        Next

        If Not Ejecutando_Tarea Then MsgBox("Se ha convertido " & Reg & " albaranes")

    End Sub

    ''' <summary>
    ''' Moves the line numbered Lin out of each matching open customer order of type '0' and into a
    ''' grouped type '1' order. The source order stays open and only its totals are recomputed; no
    ''' message is shown.
    ''' </summary>
    Private Sub Cambia_Tipo_Linea_Pedido_Cliente_01(ByVal Doc As String, ByVal Tip As String, ByVal Num As String, ByVal Lin As String)
        Dim DS, DS1 As DataSet
        Dim DR, DR2 As DataRow
        Dim Sqlupd As String
        Dim SQLWHERE As String
        Dim SQLCPC As String
        Dim SQLDPC As String
        Dim c As Integer
        Dim Cta As Boolean
        Dim Reg As Integer = 0
        Dim Cli As String
        Dim LinC As Integer = 0
        Dim Num2 As Integer = 0

        SQLWHERE = ""

        If Not Nada(Doc, False) Or Not Nada(Tip, False) Or Not Nada(Num, False) Then
            SQLWHERE = SQLWHERE & Construct(Doc, "DOCCPC", "A", False) & Construct(Tip, "TIPCPC", "A", False) & Construct(Num, "NUMCPC", "N", False)
        End If
        ' Without a document, type or number filter nothing runs, so the same line number is never
        ' pulled from every open order at once.
        If SQLWHERE <> "" Then
            SQLCPC = "SELECT * FROM CPC WHERE ESTCPC <> 'X' AND TIPCPC = '0' " & SQLWHERE
            DS = Sel(SQLCPC, "", "", False, False, "", "", False)
            For Each DR In DS.Tables(0).Rows  ' Recorremos los pedidos de cliente
                Reg = Reg + 1

                ' Reuses today's open grouped order (type '1') for the same customer in this
                ' order's series, so lines moved on one day gather in one order.
                DS1 = Sel("SELECT * FROM CPC WHERE DOCCPC = '" & Texto_Sql(DR("DOCCPC")) & "' AND TIPCPC = '1' AND CLICPC = " & DR("CLICPC") & " AND FECCPC = '" & Glo_Hoy & "' AND ESTCPC <> 'X'", "", "", False, False, "", "", False)
                ' A grouped order found here is used as fetched and is not saved again.
                If DS1.Tables(0).Rows.Count > 0 Then
                    DR2 = DS1.Tables(0).Rows(0)
                Else
                    DR2 = New_row("CPC") ' Hacemos una copia del registro
                    For c = 0 To DR2.Table.Columns.Count - 1
                        DR2(c) = DR(c)
                    Next
                    ' A new grouped order takes today's date and the current time rather than
                    ' those of the source order, which is what lets the lookup above find it later
                    ' the same day.
                    DR2("FECCPC") = Glo_Hoy
                    DR2("HORCPC") = Hora()
                    DR2("TIPCPC") = "1" ' Lo definimos como pedido de cliente agrupado
                    DR2("NUMCPC") = Contador_Acu(Cta, "", "G", 11, "", "", "", "", "", "", "") ' Cogemos el siguiente contador para un pedido
                    Get_Cli(Cta, CStr(DR("CLICPC")), "*", False)
                    DR2("IVACPC") = "N" ' Ponemos los datos para que no de más vueltas
                    DR2("REQCPC") = "N" ' Ponemos los datos para que no de más vueltas

                    Graba("CPC", DR2, "A", "", False, "", "", "", "", "")

                End If


                Num2 = Valor(Datos.Sel("SELECT 10+ISNULL(MAX(LINDPC),0) FROM DPC WHERE DOCDPC = '" & Texto_Sql(DR("DOCCPC")) & "' AND TIPDPC = '1' AND CDCDPC = " & DR2("NUMCPC"), "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0))

                ' Val turns Lin into a number, so "20" matches LINDPC 20. If no line matches,
                ' nothing moves, but both totals are still recomputed below. The old order number
                ' is prefixed to the line text, as with customer notes.
                Sqlupd = "UPDATE DPC SET TIPDPC = '1', CDCDPC = " & DR2("NUMCPC") & ", LINDPC = " & Num2 & ", TEXDPC = '" & Texto_Sql(DR("NUMCPC")) & "' + ISNULL(TEXDPC,'') WHERE DOCDPC = '" & Texto_Sql(DR("DOCCPC")) & "' AND TIPDPC = '" & Texto_Sql(DR("TIPCPC")) & "' AND CDCDPC = " & DR("NUMCPC") & " AND LINDPC = " & Val(Lin)
                Sql(Sqlupd, "", False, True)

                ' The source order is totalled without the moved line, and the grouped order with
                ' it.
                Actualiza_Totales_Doc("E", CStr(DR("DOCCPC")), CStr(DR("TIPCPC")), CStr(DR("NUMCPC")), -1, No_Hagas_Activated, True)
                Actualiza_Totales_Doc("E", CStr(DR2("DOCCPC")), CStr(DR2("TIPCPC")), CStr(DR2("NUMCPC")), -1, No_Hagas_Activated, True)

            Next
        End If
    End Sub

End Class
