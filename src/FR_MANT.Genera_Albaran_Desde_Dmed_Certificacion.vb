Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Genera_Albaran_Desde_Dmed_Certificacion(NumCmed As String, TxtCac As String, FecCac As String)
        Dim Dimcmed As DataSet
        Dim Diecac As DataSet
        Dim Valcmed As DataSet
        Dim Cac As DataRow
        Dim Dac As DataRow
        Dim Cpc As DataSet
        Dim Cacant As DataSet
        Dim Drvant As DataRow
        Dim I As Short
        Dim oks As Boolean
        Dim Tlinea As Double

        Dim artante(0) As String
        Dim desante(0) As String
        Dim cantante(0) As Double
        Dim primante(0) As Double

        Dim Cadena As String
        Dim Cliente As Integer
        Dim Die As Integer
        Dim Reg As Integer
        Dim Cantidad As Double
        Dim Cantidad_Anterior As Double

        Dim Cadena2 As String

        '
        ' No se puede generar un albarán desde una medición seleccionada si:
        ' 1.- Ya ha sido albaranada (esto se sabe porque tienen los campos VA0CMED, VA1CMED Y VA2CMED informados)
        '
        ' Proceso:
        '1.- RESCATA LA MEDICIÓN SELECCIONADA
        '2.- RESCATA EL CLIENTE, DIRECCIÓN DE FACTURACIÓN DEL CLIENTE Y FORMA DE PAGO
        '3.- CREA EL CABECERO DE ALBARÁN
        '4.- RECORRE TODAS LAS MEDICIONES DE ENTRADA HASTA LLEGAR A LA SELECCIONADA PARA COMPROBAR CUANTO SE HA CERTIFICADO DE CADA ARTÍCULO Y DESCRIPCIÓN
        '5.- SOBRE EL TOTAL DE MEDICIONES ANTERIORES (CADENA ARTÍCULO, DESCRIPCIÓN DEL ARTÍCULO Y CANTIDAD), CALCULA EL TOTAL DE MEDICIONES ANTERIORES VALIDAS,
        '   DIFERENCIA LA CANTIDAD CERTIFICADA DE LA NUEVA MEDICIÓN
        '6.- RECORRE LAS LÍNEAS DE CPC PENDIENTES PARA RESCATAR LOS PEDIDOS ORIGEN DEL DETALLE Y DESCONTAR DE LAS CANTIDADES DE LOS PEDIDOS LAS CERTIFICACIONES ANTERIORES.
        '   SI LA CANTIDAD EN PEDIDOS SUPERA A LA CANTIDAD EN CERTIFICADOS GENERA LA LÍNEA DEL CERTIFICADO PARA ESE IMPORTE.
        '7.- GRABA LAS LÍNEAS DE ALBARÁN CON LA CANTIDAD DE DMED PENDIENTE DE CERTIFICACIONES ANTERIORES QUE NO SE HA PODIDO ENLAZAR CON PEDIDOS
        '8.- AGREGA LA RELACIÓN DE ALBARANES ANTERIORES DE LA DIRECCIÓN

        Cadena = "SELECT * FROM CMED WHERE NUMCMED = " & NumCmed
        Dimcmed = Datos.Sel(Cadena)
        If Dimcmed.Tables(0).Rows.Count = 0 Then Exit Sub

        '
        ' Dirección
        '
        Die = Valor(Dimcmed.Tables(0).Rows(0)("DIECMED"))
        If Die = 0 Then
            Exit Sub
        End If
        Cadena = "SELECT CLI.* FROM DIE INNER JOIN CLI ON CLIDIE = CODCLI WHERE CODDIE = " & Die
        Diecac = Datos.Sel(Cadena)
        If Diecac.Tables(0).Rows.Count = 0 Then Exit Sub


        If Not Nada(Dimcmed.Tables(0).Rows(0)("VA2CMED"), True) Then
            MsgBox("AVISO: Ya existe el albarán de esta medición " & Dimcmed.Tables(0).Rows(0)("VA0CMED") & "-" & Dimcmed.Tables(0).Rows(0)("VA1CMED") & "-" & Dimcmed.Tables(0).Rows(0)("VA2CMED"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Cliente = Diecac.Tables(0).Rows(0)("CODCLI")

        '
        ' Hay que comprobar la fecha de facturación bloqueada
        '
        If Not Fecha_Permitida(FecCac, Traduce_Campos(Par("FECHDOCCLI"), False)) Then
            MsgBox("Aviso. Fecha " & FecCac & " bloqueada. Revise sus parámetros. No se generará el albarán")
            Exit Sub
        End If


        Cadena = "SELECT * FROM CAC WHERE DIECAC = " & Die & " ORDER BY FECCAC"
        Cacant = Datos.Sel(Cadena)

        '
        ' CONSTRUYE EL CABECERO DE ALBARAN
        '
        Cac = New_row("CAC")
        Cac("DOCCAC") = "ALB"
        Cac("TIPCAC") = "0"
        Cac("NUMCAC") = Contador_Acu(False, "", "G", 2)
        Cac("CLICAC") = Diecac.Tables(0).Rows(0)("CODCLI")
        Cac("FPACAC") = Diecac.Tables(0).Rows(0)("FPACLI")
        Cac("AGECAC") = Diecac.Tables(0).Rows(0)("AGECLI")
        Cac("DCOCAC") = Diecac.Tables(0).Rows(0)("DCOCLI")
        Cac("DPPCAC") = Diecac.Tables(0).Rows(0)("DPPCLI")
        Cac("DESCAC") = Diecac.Tables(0).Rows(0)("DESCLI")
        Cac("IVACAC") = Diecac.Tables(0).Rows(0)("IVACLI")
        Cac("REQCAC") = Diecac.Tables(0).Rows(0)("REQCLI")
        Cac("DIECAC") = Die
        Cac("ESTCAC") = "P"
        Cac("TXTCAC") = TxtCac
        Cac("FECCAC") = FecCac
        Cac("HORCAC") = Hora()
        Cac("NRECAC") = "CMED-" & formato(Dimcmed.Tables(0).Rows(0)("NUMCMED"), "0000000")
        Cac("EMPCAC") = Glo_Usu

        QuitarNulos(Cac)

        Datos.Graba("CAC", Cac)

        Reg = 0

        Dimcmed.Tables(0).Rows(0)("VA0CMED") = Cac("DOCCAC")
        Dimcmed.Tables(0).Rows(0)("VA1CMED") = Cac("TIPCAC")
        Dimcmed.Tables(0).Rows(0)("VA2CMED") = Cac("NUMCAC")
        Datos.Graba("CMED", Dimcmed.Tables(0).Rows(0), "S")

        Reg = Reg + 10

        Dac = New_row("DAC")
        Dac("DOCDAC") = Cac("DOCCAC")
        Dac("TIPDAC") = Cac("TIPCAC")
        Dac("CDCDAC") = Cac("NUMCAC")
        Dac("LINDAC") = Reg
        Dac("CODDAC") = "-"
        Dac("ALMDAC") = Par("WAL")

        QuitarNulos(Dac)

        Datos.Graba("DAC", Dac)


        Reg = Reg + 10

        Dac = New_row("DAC")
        Dac("DOCDAC") = Cac("DOCCAC")
        Dac("TIPDAC") = Cac("TIPCAC")
        Dac("CDCDAC") = Cac("NUMCAC")
        Dac("LINDAC") = Reg
        Dac("CODDAC") = "-"
        Dac("ALMDAC") = Par("WAL")
        Dac("DESDAC") = Space(10) & "----- MEDICIÓN -----" & Space(10)

        QuitarNulos(Dac)

        Datos.Graba("DAC", Dac)

        '
        '4.- RECORRE TODAS LAS MEDICIONES DE ENTRADA HASTA LLEGAR A LA SELECCIONADA PARA COMPROBAR CUANTO SE HA CERTIFICADO DE CADA ARTÍCULO Y DESCRIPCIÓN
        '
        cadena2 = "SELECT * FROM DMED INNER JOIN CMED ON NUMDMED = NUMCMED WHERE DIECMED = " & Die & Construct("<" & Dimcmed.Tables(0).Rows(0)("FECCMED"), "FECCMED", "F") & " OR (" & (Quita_and(Construct("=" & Dimcmed.Tables(0).Rows(0)("FECCMED"), "FECCMED", "F"))) & " AND NUMCMED <= " & Dimcmed.Tables(0).Rows(0)("NUMCMED") & ") ORDER BY FECCMED, NUMCMED"
        Valcmed = Datos.Sel(cadena2)

        For Each drvant In Valcmed.Tables(0).Rows

            oks = False

            For I = 1 To UBound(artante)
                If artante(I) = drvant("ARTDMED") And desante(I) = drvant("DESDMED") Then
                    Oks = True
                    If cantante(I) < drvant("CANDMED") Then
                        cantante(I) = drvant("CANDMED")
                    End If
                    If cantante(I) > drvant("CANDMED") Then
                        MsgBox("AVISO: La medición " & drvant("FECCMED") & " número " & drvant("NUMCMED") & " artículo " & drvant("ARTDMED") & " es errónea por ser inferior a mediciones anteriores" & vbCrLf & "Revise el albarán generado para comprobar y modificar las cantidades a facturar.")
                    End If
                End If
            Next
            If Not Oks Then
                ReDim Preserve artante(UBound(artante) + 1)
                ReDim Preserve desante(UBound(artante) + 1)
                ReDim Preserve cantante(UBound(cantante) + 1)
                ReDim Preserve primante(UBound(primante) + 1)
                artante(UBound(artante)) = drvant("ARTDMED")
                desante(UBound(artante)) = drvant("DESDMED")
                cantante(UBound(cantante)) = drvant("CANDMED")
                primante(UBound(primante)) = drvant("PREDMED")
            End If

        Next

        '
        ' Imprime el total de mediciones certificadas
        '
        For I = 1 To UBound(artante)

            Reg = Reg + 10

            Dac = New_row("DAC")
            Dac("DOCDAC") = Cac("DOCCAC")
            Dac("TIPDAC") = Cac("TIPCAC")
            Dac("CDCDAC") = Cac("NUMCAC")
            Dac("LINDAC") = Reg
            Dac("CODDAC") = "-"
            Dac("ALMDAC") = Par("WAL")
            Dac("DESDAC") = formato(desante(I), "", 35) & " Total" & mk_edit("1", cantante(I))

            QuitarNulos(Dac)

            Datos.Graba("DAC", Dac)

        Next

        Reg = Reg + 10
        Dac = New_row("DAC")
        Dac("DOCDAC") = Cac("DOCCAC")
        Dac("TIPDAC") = Cac("TIPCAC")
        Dac("CDCDAC") = Cac("NUMCAC")
        Dac("LINDAC") = Reg
        Dac("CODDAC") = "-"
        Dac("ALMDAC") = Par("WAL")

        QuitarNulos(Dac)

        Datos.Graba("DAC", Dac)

        Reg = 0

        For I = 1 To UBound(artante)
            Cadena = "SELECT ISNULL(SUM(CANDAC),0) FROM VI_CAC_DAC WHERE DIECAC = " & Die & " AND CODDAC = '" & Replace(artante(I), "'", "''") & "' AND DESDAC = '" & Replace(desante(I), "'", """") & "'"
            Cantidad_Anterior = Valor(Datos.Sel(Cadena, "", "", False, False, "", "", True).Tables(0).Rows(0)(0))
            Cantidad = cantante(I) - Cantidad_Anterior
            If Cantidad < 0 Then Cantidad = 0
            Do
                Oks = False
                'Obtener el número de pedido (CPC) cuyas diferencias aún apuntan a esa descripción
                Cadena = "SELECT * FROM VI_CPC_DPC WHERE CLICPC = " & Cliente & " AND DIECPC = " & Die & " AND CODDPC = '" & Replace(artante(I), "'", "''") & "' AND DESDPC = '" & Replace(desante(I), "'", """") & "' AND CANDPC > CA1DPC ORDER BY LINDPC"
                Cpc = Datos.Sel(Cadena, "", "", False, False, "", "", True)
                If Cpc.Tables(0).Rows.Count > 0 Then
                    Oks = True
                    If Cpc.Tables(0).Rows(0)("PREDPC") <> 0 Then
                        primante(I) = Cpc.Tables(0).Rows(0)("PREDPC")
                    End If
                    Tlinea = Cpc.Tables(0).Rows(0)("CANDPC") - Cpc.Tables(0).Rows(0)("CA1DPC")
                    If Tlinea > Cantidad Then Tlinea = Cantidad
                    If Tlinea > 0 Then
                        Comm_Par4 = ""
                        Comm_Par5 = ""
                        Glo_Automatico = True
                        '
                        '  ENLACE-C-A=DOC1|TIP1|DOC2|TIP2|NUM2|NLI2|DOC3|TIP3|NU3|NLI3|CAN3|BAS3|DES3|IVA3|REQ3|SPV3|OPE3|TXT3|OBS3|JUR3|CH33|FEC3|TotA3|TotB3|TotC3|TotD3|TotF3|LinP3|CA13|
                        '  ENLACE-C-A=CPC   |  |CAC|ALB|0 |4  |    |   |C|E|  |  |  |  |   |N|  | |  | | |         |      |     |     |
                        '
                        Procesa_Funcion("(FUN-ENLACE-C-A=CPC|" & Cpc.Tables(0).Rows(0)("DOCCPC") & "|" & Cpc.Tables(0).Rows(0)("TIPCPC") & "|CAC|ALB|0|" & Cpc.Tables(0).Rows(0)("NUMCPC") & "|" & Cpc.Tables(0).Rows(0)("NUMCPC") & "||||||||||||||E||||N||" & FecCac & "|" & Cpc.Tables(0).Rows(0)("LINDPC") & "|" & Valor_00(Tlinea) & "|" & Cac("NUMCAC") & "|A|0||0)")
                        Glo_Automatico = False
                    End If
                    Graba_Docu(Cpc.Tables(0).Rows(0)("DOCDPC"), Cpc.Tables(0).Rows(0)("TIPDPC"), Cpc.Tables(0).Rows(0)("CDCDPC"), "CPC")
                    Cantidad = Cantidad - Tlinea
                End If
                '
            Loop Until Cantidad = 0 Or Not Oks
            Reg = Datos.Max_Campo("DAC", "LINDAC", "DOCDAC='ALB' AND TIPDAC ='0' AND CDCDAC = " & Cac("NUMCAC"), "")
            If Cantidad <> 0 Then
                Reg = Reg + 10
                Dac = New_row("DAC")
                Dac("DOCDAC") = Cac("DOCCAC")
                Dac("TIPDAC") = Cac("TIPCAC")
                Dac("CDCDAC") = Cac("NUMCAC")
                Dac("LINDAC") = Reg
                Dac("CODDAC") = artante(I)
                Dac("DESDAC") = desante(I)
                Dac("CANDAC") = Cantidad
                Dac("ALMDAC") = Par("WAL")
                Dac("PREDAC") = primante(I)
                Dac("TOTDAC") = Total_Linea(Dac, "DAC", 2)

                QuitarNulos(Dac)

                Datos.Graba("DAC", Dac)
            End If
        Next

        If Cacant.Tables(0).Rows.Count <> 0 Then
            Reg = Reg + 10
            Dac = New_row("DAC")
            Dac("DOCDAC") = Cac("DOCCAC")
            Dac("TIPDAC") = Cac("TIPCAC")
            Dac("CDCDAC") = Cac("NUMCAC")
            Dac("LINDAC") = Reg
            Dac("CODDAC") = "-"
            Dac("ALMDAC") = Par("WAL")

            QuitarNulos(Dac)

            Datos.Graba("DAC", Dac)
            For Each drvant In Cacant.Tables(0).Rows
                QuitarNulos(drvant)

                Reg = Reg + 10
                Dac = New_row("DAC")
                Dac("DOCDAC") = Cac("DOCCAC")
                Dac("TIPDAC") = Cac("TIPCAC")
                Dac("CDCDAC") = Cac("NUMCAC")
                Dac("LINDAC") = Reg
                Dac("CODDAC") = "-"
                Dac("ALMDAC") = Par("WAL")
                Dac("DESDAC") = "Fecha:" & formato(drvant("FECCAC"), "dd/mm/yyyy") & "  " & Mid(drvant("TXTCAC"), 1, 30) & mk_edit("1", drvant("BAICAC"))

                QuitarNulos(Dac)

                Datos.Graba("DAC", Dac)

            Next
        End If
        MsgBox("Se generó el albarán " & Cac("NUMCAC"))

    End Sub
End Class
