Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks up the value of field Txt in the tables its links name, and fills the fields the
    ''' links name from the row found. Link k is part k of each of:
    '''   En1  (TABLE|DEST1|DEST2...)  the table, then the fields of this screen to fill;
    '''   En2  (KEY|SRC1|SRC2...)      the table's column holding Txt's value, then the columns
    '''                                whose values go to DEST1, DEST2...;
    '''   En4  an extra condition for every lookup (it may name fields with @).
    ''' The hidden box ENL_kTABLE_FIELD gets "1" when the row exists, "0" when not (the DEST
    ''' fields are then emptied); saving checks those boxes (Enlace_Ok). A lookup is repeated for
    ''' the same value only when Forzar; with Solo_Marca the boxes are set and no field is filled.
    ''' </summary>
    Private Sub Haz_Enlazas(ByVal Txt As MiTextbox, ByVal Forzar As Boolean, ByVal Solo_Marca As Boolean)
        Dim Enlaces(), Columnas() As String
        Dim Destinos(), Origenes() As String
        Dim Caja As MiTextbox
        Dim Ds As DataSet
        Dim Condicion As String
        Dim Clave As Object
        Dim Encontrado As Boolean

        If Txt Is Nothing OrElse Txt.En1 = "" Then Exit Sub
        Enlaces = Get_Partes(Txt.En1)
        Columnas = Get_Partes(Txt.En2)
        For K As Integer = 1 To UBound(Enlaces)
            Destinos = Get_Campos(Quita_Parentesis(Enlaces(K)))
            If Destinos(1) = "" OrElse Mid(Destinos(1), 1, 1) = "=" Then Continue For
            If Not Existe_Texto("ENL_" & K & Destinos(1) & "_" & Txt.Nombre) Then Continue For
            Caja = Texto("ENL_" & K & Destinos(1) & "_" & Txt.Nombre)
            If Not Forzar AndAlso Cadena(Caja.Tag) = Txt.Text AndAlso Caja.Text <> "" Then Continue For
            Caja.Tag = Txt.Text

            Encontrado = False
            Ds = Nothing
            If K <= UBound(Columnas) AndAlso Not Nada(Txt.Text, False) Then
                Origenes = Get_Campos(Quita_Parentesis(Columnas(K)))
                If Origenes(1) <> "" Then
                    Condicion = Origenes(1) & " = @P0"
                    If Txt.En4 <> "" Then Condicion = Condicion & " AND (" & Traduce_Campos(Quita_Parentesis(Txt.En4), False) & ")"
                    If Txt.Tip = "N" Then Clave = Valor(Txt.Text) Else Clave = Txt.Text
                    Try
                        Ds = Lee_Sql("SELECT TOP 1 * FROM " & Destinos(1) & " WHERE " & Condicion, If(Cadena(Cnn) = "", Datos.Genera_Cnn(""), Cnn), Clave)
                        Encontrado = Ds.Tables(0).Rows.Count > 0
                    Catch ex As Exception
                        Depura("Enlace " & Txt.Nombre & " con " & Destinos(1) & ": " & ex.Message, False)
                    End Try
                End If
            End If
            Caja.Text = IIf(Encontrado, "1", "0")
            If Solo_Marca Then Continue For

            Origenes = If(K <= UBound(Columnas), Get_Campos(Quita_Parentesis(Columnas(K))), New String() {"", ""})
            For D As Integer = 2 To UBound(Destinos)
                If Encontrado AndAlso D <= UBound(Origenes) AndAlso Ds.Tables(0).Columns.IndexOf(Origenes(D)) <> -1 Then
                    Pon_Valor_Enlace(Destinos(D), Ds.Tables(0).Rows(0)(Origenes(D)))
                ElseIf Not Encontrado Then
                    Pon_Valor_Enlace(Destinos(D), "")
                End If
            Next
        Next
    End Sub

    ''' <summary>Writes a value a link found into field or label Destino, edited as the field's type asks.</summary>
    Private Sub Pon_Valor_Enlace(ByVal Destino As String, ByVal Dato As Object)
        Dim Campo As MiTextbox
        If Existe_Texto(Destino) Then
            Campo = Texto(Destino)
            If Dato Is DBNull.Value OrElse Cadena(Dato) = "" Then
                Campo.Text = ""
            ElseIf Campo.Tip = "N" Then
                Campo.Text = mk_edit(Campo.Formato, Cadena(Dato), False)
            ElseIf Campo.Tip = "F" Then
                Campo.Text = mk_fec(Cadena(Dato))
            Else
                Campo.Text = RTrim(Cadena(Dato))
            End If
        ElseIf Existe_Label(Destino) Then
            Label(Destino).Text = RTrim(Cadena(Dato))
        End If
    End Sub

    ''' <summary>
    ''' ENLACE-C-A: the link of documents, as the action gives its fields (C(1) to C(35)): source
    ''' header table, document and type; target header table (??? or empty: the one of the target
    ''' document), document and type; source numbers, customers (or suppliers), addresses, dates,
    ''' payment methods and agents from and to; series from and to; payment states; link kind (U:
    ''' one document per customer, else one per source); grouping (DIR: per address too); invoicing
    ''' key; print (S); break on payment and agent; discounts; date of the new documents; source
    ''' line, its units and the target number of a partial link; the selection (A automatic, M
    ''' by hand); the check of documents being edited (1); (unused); the line's weight. The sources
    ''' are chosen as Enlace_Doc_Sel chooses them and linked by Enlace_Doc; those of sizes and
    ''' colours (tables CDCTC, CDPTC) by Enlace_Doc_Sel_Tyc and Enlace_Doc_Tyc.
    ''' </summary>
    Private Sub Enlace_C_A(ByVal C() As String)
        Dim DsIni As DataSet = Nothing
        Dim Wsel_Imp As String = ""
        Dim Eor As String = IIf(Mid(C(1), 3, 1) = "C", "E", "R")
        Dim Fecha As String = C(28)
        If Not IsDate(Fecha) Then Fecha = Format(Today, "dd/MM/yyyy")
        If Nada(C(4), False) Or C(4) = "???" Then C(4) = Set_Fic_Cab(C(5), Eor)
        If Mid(C(1), 4, 2) = "TC" Then
            Enlace_Doc_Sel_Tyc(C(1), C(2), C(3), C(4), C(5), C(6), C(7), C(8), C(9), C(10), C(11), C(12), C(13), C(14), C(15), C(16), C(17), C(18), C(19), C(20),
                               C(21), C(22), C(23), C(32), DsIni, Wsel_Imp, "", C(24))
            Enlace_Doc_Tyc(C(1), C(2), C(3), C(4), C(5), C(6), Eor, C(22), C(23), C(24), C(25), C(26), C(27), Fecha, DsIni, C(29), C(30), C(31))
        Else
            Enlace_Doc_Sel(C(1), C(2), C(3), C(4), C(5), C(6), C(7), C(8), C(9), C(10), C(11), C(12), C(13), C(14), C(15), C(16), C(17), C(18), "", "", C(19), C(20),
                           C(21), C(22), C(23), C(32), DsIni, Wsel_Imp, "", "", "", "", "", C(24), Valor(C(33)) <> 0, "", "", "", "", "", "", "")
            Enlace_Doc(C(1), C(2), C(3), C(4), C(5), C(6), C(22), C(23), C(25), Fecha, DsIni, C(29), C(30), C(31), C(35), C(32) <> "A")
        End If
    End Sub

    ''' <summary>
    ''' The link of documents (budgets, orders, delivery notes, invoices of customers or suppliers):
    ''' each selected source of DsIni goes, with the units and weight its lines still have to serve
    ''' (CAN less CA1, PES less PE1), to a document Doc_fin-Tip_fin of table Cdc_fin: document
    ''' WNum_Destino when it exists, else a new one per source, or with Tipo_Enlace "U" one per
    ''' customer (and address with Forma_Enlace "DIR"). A new document copies the source's header,
    ''' keeps where it comes from (VD0-VD2), is dated Fecha, pending (P) and numbered as its kind
    ''' is (Numero_Enlace); the lines follow its last one. The source lines count what went (CA1,
    ''' PE1); the source header, and its fields on the screen, keep the target (VA0-VA2) and,
    ''' linked whole, turn to state X. A partial link (WParcial_Lin) takes only that line, with
    ''' WParcial_Can units and WParcial_Pes weight when given, and Comm_Par4 and Comm_Par5 as its lot
    ''' and second quantity when set. Each document made is finished by Fin_Creacion_Doc (a partial
    ''' one has its totals worked out); with WImpresion "S" they are printed, and Avisa tells which.
    ''' </summary>
    Private Sub Enlace_Doc(ByVal Cdc_ini As String, ByVal Doc_ini As String, ByVal Tip_ini As String, ByVal Cdc_fin As String, ByVal Doc_fin As String, ByVal Tip_fin As String,
                           ByVal Tipo_Enlace As String, ByVal Forma_Enlace As String, ByVal WImpresion As String, ByVal Fecha As String, ByVal DsIni As DataSet,
                           ByVal WParcial_Lin As String, ByVal WParcial_Can As String, ByVal WNum_Destino As String, ByVal WParcial_Pes As String, ByVal Avisa As Boolean)
        Dim Eor As String = IIf(Mid(Cdc_ini, 3, 1) = "C", "E", "R")
        Dim Cli_Pro As String = IIf(Eor = "E", "CLI", "PRO")
        Dim Titular_Txt As String = IIf(Eor = "E", "Cliente ", "Proveedor ")
        Dim Ddc_ini As String = "D" & Mid(Cdc_ini, 2)
        Dim Ddc_fin As String = "D" & Mid(Cdc_fin, 2)
        Dim Cdc As String = Set_Cdc_Cdp(Eor)
        Dim Parcial As Boolean = Valor(WParcial_Lin) <> 0
        Dim Factura As DataRow = Nothing
        Dim Cliente_Factura As DataSet = Nothing
        Dim Origen_Factura As DataRow = Nothing
        Dim Ds_Cli As DataSet
        Dim Lineas As DataSet
        Dim Linea As DataRow
        Dim No_Hay, Grabado, Error_Alta As Boolean
        Dim Lin, Can, Pes, Numero As Double
        Dim Primero As Double = 0, Ultimo As Double = 0

        If Nada(Doc_ini, False) Or Nada(Doc_fin, False) Then
            MsgBox("Debe seleccionar un tipo de documento inicial y final", MsgBoxStyle.Critical)
            Exit Sub
        End If
        If DsIni Is Nothing OrElse DsIni.Tables.Count = 0 Then Exit Sub
        If Not Fecha_Permitida(Fecha, Traduce_Campos(Par("FECHDOCCLI"), False)) Then
            Aviso_Accion("La fecha " & Fecha & " pertenece a un período bloqueado. Parámetro FECHDOCCLI")
            Exit Sub
        End If
        If Parcial And DsIni.Tables(0).Rows.Count = 0 Then
            Aviso_Accion("Documento origen no encontrado o no está pendiente")
            Exit Sub
        End If

        For Each Origen As DataRow In DsIni.Tables(0).Rows
            If Cadena(Origen("SEL")) = "N" Then Continue For
            If Cadena(Origen("EST" & Cdc_ini)) = "Z" Then
                Aviso_Accion("AVISO: Documento " & Cadena(Origen("NUM" & Cdc_ini)) & " en estado Z (Retenido)")
                Continue For
            End If
            If Eor = "E" Then
                Ds_Cli = Get_Cli(No_Hay, Origen(Cli_Pro & Cdc_ini), "*", False)
            Else
                Ds_Cli = Get_Pro(No_Hay, Origen(Cli_Pro & Cdc_ini), "*", False)
            End If
            If No_Hay Then
                Aviso_Accion(Titular_Txt & Cadena(Origen(Cli_Pro & Cdc_ini)) & " no existe")
                Continue For
            End If
            If Cadena(Ds_Cli.Tables(0).Rows(0)("BLQ" & Cli_Pro)) = "S" Then
                Aviso_Accion(Titular_Txt & Cadena(Origen(Cli_Pro & Cdc_ini)) & " " & Cadena(Ds_Cli.Tables(0).Rows(0)("NOM" & Cli_Pro)) & " bloqueado")
                Continue For
            End If

            ' The document it goes to.
            If Factura Is Nothing AndAlso Valor(WNum_Destino) <> 0 Then
                Dim Destino As DataSet = Get_Cab(No_Hay, Doc_fin, Tip_fin, Valor(WNum_Destino), Eor, "*", False)
                If Not No_Hay Then
                    Factura = Destino.Tables(0).Rows(0)
                    If Parcial And Valor(Factura(Cli_Pro & Cdc_fin)) <> Valor(Origen(Cli_Pro & Cdc_ini)) Then
                        Aviso_Accion("AVISO: El " & Titular_Txt & "no coincide. No se puede realizar el enlace parcial.")
                        Exit Sub
                    End If
                    Cliente_Factura = Ds_Cli
                    Origen_Factura = Origen
                End If
            End If
            If Factura Is Nothing OrElse (Valor(WNum_Destino) = 0 AndAlso Not (Tipo_Enlace = "U" AndAlso Valor(Factura(Cli_Pro & Cdc_fin)) = Valor(Origen(Cli_Pro & Cdc_ini)) _
                                                                                AndAlso (Forma_Enlace <> "DIR" OrElse Valor(Factura("DIE" & Cdc_fin)) = Valor(Origen("DIE" & Cdc_ini))))) Then
                If Factura IsNot Nothing Then Fin_Enlace_Doc(Eor, Cdc_fin, Factura, Cliente_Factura, Origen_Factura, Cdc_ini, Parcial)
                Numero = Numero_Enlace(Eor, Cdc_fin, Doc_fin, Tip_fin)
                If Numero = 0 Then Exit Sub
                Factura = Copy_Row(Origen, Cdc_ini, Cdc_fin)
                Factura("DOC" & Cdc_fin) = Doc_fin
                Factura("TIP" & Cdc_fin) = Tip_fin
                Factura("NUM" & Cdc_fin) = Numero
                Factura("FEC" & Cdc_fin) = CDate(Fecha)
                Factura("EST" & Cdc_fin) = "P"
                Pon(Factura, "HOR" & Cdc_fin, Hora())
                Pon(Factura, "EMP" & Cdc_fin, Glo_Usu)
                Pon(Factura, "VD0" & Cdc_fin, Origen("DOC" & Cdc_ini))
                Pon(Factura, "VD1" & Cdc_fin, Origen("TIP" & Cdc_ini))
                Pon(Factura, "VD2" & Cdc_fin, Origen("NUM" & Cdc_ini))
                For Each Columna As String In {"VA0", "VA1", "VA2", "VA3"}
                    Pon(Factura, Columna & Cdc_fin, DBNull.Value)
                Next
                Graba(Cdc_fin, Factura, "A", "", Grabado)
                If Not Grabado Then Exit For
                If Primero = 0 Then Primero = Numero
                Ultimo = Numero
                Cliente_Factura = Ds_Cli
                Origen_Factura = Origen
            End If

            ' The lines, after the last one the document has.
            Lin = Ultima_Linea(Ddc_fin, Cdc, Factura("DOC" & Cdc_fin), Factura("TIP" & Cdc_fin), Factura("NUM" & Cdc_fin))
            Lineas = Sel_Parametros("SELECT * FROM " & Ddc_ini & " WHERE DOC" & Ddc_ini & " = @P0 AND TIP" & Ddc_ini & " = @P1 AND " & Cdc & Ddc_ini & " = @P2 ORDER BY LIN" & Ddc_ini,
                                    Origen("DOC" & Cdc_ini), Origen("TIP" & Cdc_ini), Origen("NUM" & Cdc_ini))
            For Each Fila As DataRow In Lineas.Tables(0).Rows
                If Parcial AndAlso Valor(Fila("LIN" & Ddc_ini)) <> Valor(WParcial_Lin) Then Continue For
                Can = Col(Fila, "CAN" & Ddc_ini) - Col(Fila, "CA1" & Ddc_ini)
                Pes = Col(Fila, "PES" & Ddc_ini) - Col(Fila, "PE1" & Ddc_ini)
                If Parcial Then
                    If Valor(WParcial_Can) <> 0 Then Can = Valor(WParcial_Can)
                    If Valor(WParcial_Pes) <> 0 Then Pes = Valor(WParcial_Pes)
                ElseIf Col(Fila, "CAN" & Ddc_ini) > 0 And Can <= 0 And Pes <= 0 Then
                    Continue For
                End If
                Linea = Copy_Row(Fila, Ddc_ini, Ddc_fin)
                Linea("DOC" & Ddc_fin) = Factura("DOC" & Cdc_fin)
                Linea("TIP" & Ddc_fin) = Factura("TIP" & Cdc_fin)
                Linea(Cdc & Ddc_fin) = Factura("NUM" & Cdc_fin)
                Lin += 10
                Linea("LIN" & Ddc_fin) = Lin
                Linea("CAN" & Ddc_fin) = Can
                Pon(Linea, "PES" & Ddc_fin, Pes)
                Pon(Linea, "CA1" & Ddc_fin, 0)
                Pon(Linea, "PE1" & Ddc_fin, 0)
                If Parcial And Comm_Par4 <> "" Then Pon(Linea, "LOT" & Ddc_fin, Comm_Par4)
                If Parcial And Comm_Par5 <> "" Then Pon(Linea, "CA2" & Ddc_fin, Valor(Comm_Par5))
                Linea("TOT" & Ddc_fin) = Total_Linea(Linea, Ddc_fin)
                Inserta(Ddc_fin, Linea, Error_Alta)
                If Error_Alta Then Continue For
                If Fila.Table.Columns.Contains("CA1" & Ddc_ini) Then
                    Sql_Parametros("UPDATE " & Ddc_ini & " SET CA1" & Ddc_ini & " = ISNULL(CA1" & Ddc_ini & ",0) + @P0" & IIf(Fila.Table.Columns.Contains("PE1" & Ddc_ini), ", PE1" & Ddc_ini & " = ISNULL(PE1" & Ddc_ini & ",0) + @P4", "") &
                                   " WHERE DOC" & Ddc_ini & " = @P1 AND TIP" & Ddc_ini & " = @P2 AND " & Cdc & Ddc_ini & " = @P3 AND LIN" & Ddc_ini & " = @P5",
                                   Can, Fila("DOC" & Ddc_ini), Fila("TIP" & Ddc_ini), Fila(Cdc & Ddc_ini), Pes, Fila("LIN" & Ddc_ini))
                End If
            Next

            ' The source keeps where it went; linked whole, it is done.
            Dim Marcas As String = ""
            Dim Valores As New List(Of Object) From {Origen("DOC" & Cdc_ini), Origen("TIP" & Cdc_ini), Origen("NUM" & Cdc_ini)}
            If Not Parcial Then Marcas = ", EST" & Cdc_ini & " = 'X'"
            For Each Par_Va In {({"VA0", Factura("DOC" & Cdc_fin)}), ({"VA1", Factura("TIP" & Cdc_fin)}), ({"VA2", Factura("NUM" & Cdc_fin)})}
                If Origen.Table.Columns.Contains(Par_Va(0) & Cdc_ini) Then
                    Marcas = Marcas & ", " & Par_Va(0) & Cdc_ini & " = @P" & Valores.Count
                    Valores.Add(Par_Va(1))
                    If Existe_Texto(Par_Va(0) & Cdc_ini) Then Texto(Par_Va(0) & Cdc_ini).Text = Cadena(Par_Va(1))
                End If
            Next
            If Marcas <> "" Then
                Sql_Parametros("UPDATE " & Cdc_ini & " SET " & Mid(Marcas, 3) & " WHERE DOC" & Cdc_ini & " = @P0 AND TIP" & Cdc_ini & " = @P1 AND NUM" & Cdc_ini & " = @P2", Valores.ToArray())
            End If
            If Not Parcial AndAlso Existe_Texto("EST" & Cdc_ini) Then Texto("EST" & Cdc_ini).Text = "X"
        Next
        If Factura IsNot Nothing Then Fin_Enlace_Doc(Eor, Cdc_fin, Factura, Cliente_Factura, Origen_Factura, Cdc_ini, Parcial)

        If WImpresion = "S" And Primero <> 0 Then Imprime_doc_Enlace(Cdc_fin, Primero, Ultimo, Tip_fin, TextoText("COPIAS"), False, 0, 0, "", "")
        If Avisa And Not Parcial And Not Glo_Automatico Then
            If Ultimo <> 0 Then
                Aviso_Accion("Generado documento " & Doc_fin & " - " & Ultimo)
            Else
                Aviso_Accion("No ha generado ningún documento")
            End If
        End If
    End Sub

    ''' <summary>The number of a new document Doc_fin-Tip_fin of table Cdc_fin, as the program gives
    ''' it by kind: a delivery note (CAC) from counter 2; an invoice from its series counter (SERIE-FAC,
    ''' for suppliers 14 for type 1 and 4 otherwise under CYG, else SERIE-FAR), as Enlace_Doc_Tyc gives
    ''' it; the others after the last of their kind. Numbers taken are passed over; a counter that
    ''' gives none is told and 0 returned.</summary>
    Private Function Numero_Enlace(ByVal Eor As String, ByVal Cdc_fin As String, ByVal Doc_fin As String, ByVal Tip_fin As String) As Double
        Dim Drn As Integer = 0
        Dim Serie As String = ""
        Dim Sin_Numero As Boolean
        Dim Numero As Double
        If Cdc_fin = "CAC" Then
            Drn = 2
        ElseIf Doc_fin = "FAC" And Eor = "R" And Par("CYG") = "S" Then
            Drn = IIf(Tip_fin = "1", 14, 4)
        ElseIf Doc_fin = "FAC" Then
            Serie = "SERIE-" & IIf(Eor = "E", "FAC", "FAR") & Tip_fin & "-"
        End If
        Do
            If Drn = 0 And Serie = "" Then
                Numero = 1 + Valor(Sel_Parametros("SELECT MAX(NUM" & Cdc_fin & ") FROM " & Cdc_fin & " WHERE DOC" & Cdc_fin & " = @P0 AND TIP" & Cdc_fin & " = @P1", Doc_fin, Tip_fin).Tables(0).Rows(0)(0))
            Else
                Numero = Contador_Acu(Sin_Numero, "", "G", Drn, "", "", "", "", "", Serie, "")
                If Sin_Numero Then
                    MsgBox("El contador " & IIf(Serie = "", Drn, Serie) & " está a cero. Indique una numeración", MsgBoxStyle.OkOnly)
                    Return 0
                End If
            End If
        Loop While Existe_Cab(Doc_fin, Tip_fin, Numero, Eor)
        Return Numero
    End Function

    ''' <summary>A document the link made is finished: Fin_Creacion_Doc with the customer (or
    ''' supplier) and the source it comes from; a partial link only has its totals worked out.</summary>
    Private Sub Fin_Enlace_Doc(ByVal Eor As String, ByVal Cdc_fin As String, ByVal Factura As DataRow, ByVal Cliente As DataSet, ByVal Origen As DataRow, ByVal Cdc_ini As String, ByVal Parcial As Boolean)
        Dim Otro_Dnum_I, Otro_Dnum_F As Integer
        If Parcial Then
            Version7.Actualiza_Totales_Doc(Eor, Factura("DOC" & Cdc_fin), Factura("TIP" & Cdc_fin), Factura("NUM" & Cdc_fin))
        Else
            Fin_Creacion_Doc(Eor, Cadena(Factura("DOC" & Cdc_fin)), Cadena(Factura("TIP" & Cdc_fin)), Cadena(Factura("NUM" & Cdc_fin)), Valor(Origen("NUM" & Cdc_ini)), Cliente,
                             Otro_Dnum_I, Otro_Dnum_F, False, Cadena(Origen("FEC" & Cdc_ini)))
        End If
    End Sub

    ''' <summary>
    ''' COPIAR-DOC: the lines of document Doc-Tip-Num (sales E or purchases R) copied, as they are,
    ''' after the last line of document Doc2-Tip2-Num2, whose totals are worked out again. Returns
    ''' the lines copied; a document that does not exist is told and nothing is copied.
    ''' </summary>
    Private Function Copia_Detalle(ByVal Eor As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String,
                                   ByVal Eor2 As String, ByVal Doc2 As String, ByVal Tip2 As String, ByVal Num2 As String) As Integer
        Dim Det As String = Set_Fic_Det(Doc, Eor), Det2 As String = Set_Fic_Det(Doc2, Eor2)
        Dim Cdc As String = Set_Cdc_Cdp(Eor), Cdc2 As String = Set_Cdc_Cdp(Eor2)
        Dim No_Hay, Error_Alta As Boolean
        Dim Copiadas As Integer = 0
        For Each Documento In {({Eor, Doc, Tip, Num}), ({Eor2, Doc2, Tip2, Num2})}
            If Not Existe_Cab(Documento(1), Documento(2), Valor(Documento(3)), Documento(0)) Then
                Aviso_Accion("AVISO: No existe el documento " & Documento(1) & "-" & Documento(2) & "-" & Documento(3))
                Return 0
            End If
        Next
        Dim Lin As Double = Ultima_Linea(Det2, Cdc2, Doc2, Tip2, Valor(Num2))
        For Each Fila As DataRow In Get_Det_All(No_Hay, Doc, Tip, Valor(Num), Eor, "*", False).Tables(0).Rows
            Dim Linea As DataRow = Copy_Row(Fila, Det, Det2)
            Linea("DOC" & Det2) = Doc2
            Linea("TIP" & Det2) = Tip2
            Linea(Cdc2 & Det2) = Valor(Num2)
            Lin += 10
            Linea("LIN" & Det2) = Lin
            Pon(Linea, "CA1" & Det2, 0)
            Pon(Linea, "PE1" & Det2, 0)
            Inserta(Det2, Linea, Error_Alta)
            If Not Error_Alta Then Copiadas += 1
        Next
        Version7.Actualiza_Totales_Doc(Eor2, Doc2, Tip2, Valor(Num2))
        Return Copiadas
    End Function

    ''' <summary>The last line of document Doc-Tip-Num in detail table Det (0 with none); Cdc names its number column.</summary>
    Private Function Ultima_Linea(ByVal Det As String, ByVal Cdc As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object) As Double
        Return Valor(Sel_Parametros("SELECT MAX(LIN" & Det & ") FROM " & Det & " WHERE DOC" & Det & " = @P0 AND TIP" & Det & " = @P1 AND " & Cdc & Det & " = @P2", Doc, Tip, Num).Tables(0).Rows(0)(0))
    End Function

End Class
