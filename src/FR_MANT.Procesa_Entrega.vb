' Turns a delivery (a CEN header with DEN lines) into delivery-note content. It first serves the
' client's pending order lines, then adds whatever delivered quantity no order covered.
' Procesa_Entrega resolves client and address, then takes one of two paths. Without Glo_Tallas it
' links CPC/DPC order lines to a CAC note through Procesa_Funcion and writes leftovers as DAC
' lines. With Glo_Tallas it builds a new CDCTC/DDCTC note with one quantity column per size. Both
' paths record progress in DEN's ASIDEN and ASIPESDEN, which each query re-reads to find what is
' still unassigned.
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WNUMCEN picks the delivery; when it is empty, the client, address and delivery number are
    ''' read from the form's CLICEN, DIECEN and NUMCEN fields instead. EnvCpc, when not empty,
    ''' narrows the non-size path to order lines whose ENVCPC equals it.
    ''' </summary>
    Private Sub Procesa_Entrega(WNUMCEN As String, EnvCpc As String)

        'EnvCpc: En entregas de pedidos indica el envío del pedido maestro
        'Cliente y Dirección no pueden cambiar, así que se ordena no criterio de cliente,dirección sólo

        Comun_Publico.Comm_Par4 = ""
        Comun_Publico.Comm_Par5 = ""

        ' Key (document, type, number) of the last order for which a matching line was seen, used
        ' to call Graba_Docu once per order change and once more after the loop.
        Dim SBLI As String = ""
        Dim SBDO As String = ""
        Dim SBCDC As String = ""

        Dim OQST As String
        ' The original ST0 caption is kept in OQST and must be restored on every exit path,
        ' including the two early Exit Sub branches further down.
        OQST = Par("ST0") : Par_Tab.Columns("ST0").Caption = "N"

        Dim WAL As String
        ' These "0" defaults remain when WNUMCEN names no CEN row, so the order queries then look
        ' for client 0 and address 0.
        Dim WCLICEN As String = "0"
        Dim WDIECEN As String = "0"
        Dim WNEN As String
        If WNUMCEN <> "" Then
            WNEN = "SELECT CLICEN, DIECEN FROM CEN WHERE NUMCEN = " & Valor(WNUMCEN)
            Dim DS As DataSet
            DS = Datos.Sel(WNEN)
            If DS.Tables(0).Rows.Count > 0 Then
                WCLICEN = DS.Tables(0).Rows(0).Item("CLICEN")
                WDIECEN = DS.Tables(0).Rows(0).Item("DIECEN")
            End If
        Else
            WCLICEN = TextoText("CLICEN")
            WDIECEN = TextoText("DIECEN")
            WNUMCEN = TextoText("NUMCEN")
        End If

        Dim re As DataRow = Nothing
        Dim ra0 As DataRow

        Dim DTP As DataSet

        Dim DT As DataSet
        Dim DA0 As DataSet
        Dim Acu As DataSet
        Dim Dp As DataSet
        Dim Dc As DataSet

        Dim rp As DataRow
        Dim rc As DataRow

        Dim W As String

        Dim CPC As String
        Dim lp As Double
        Dim lc As Double
        Dim POS As Integer

        Dim ExistePedPnd As Boolean
        Dim Es_Publico As Boolean

        Dim DP16 As String

        If Not Glo_Tallas Then
            ' Repeats full passes until one pass assigns nothing; each pass re-reads orders and
            ' delivery lines from the database, so assignments saved in the previous pass shrink
            ' what is pending.
            Do
                ExistePedPnd = False
                If EnvCpc <> "" Then
                    ' Single quotes are doubled so the value can sit inside the SQL string
                    ' literal.
                    DP16 = " AND ENVCPC = '" + Replace(EnvCpc, "'", "''") + "'"
                Else
                    DP16 = ""
                End If
                ' Order lines of open orders (ESTCPC below 'X') that still lack quantity or
                ' weight, for this client and address only, oldest order first so earlier orders
                ' are served first.
                W = "SELECT DOCDPC, TIPDPC, CDCDPC, LINDPC, CODDPC, CANDPC, CA1DPC, PESDPC, PE1DPC " & _
                                             "FROM VI_CPC_DPC INNER JOIN ART ON CODDPC = CODART " & _
                                             "WHERE ESTCPC < 'X' AND (CANDPC > CA1DPC OR PESDPC > PE1DPC) AND DOCCPC = DOCDPC AND TIPCPC = TIPDPC " & _
           "AND NUMCPC = CDCDPC AND CLICPC = " & Valor(WCLICEN) & " AND DIECPC = " & Valor(WDIECEN) & DP16 + " ORDER BY FECCPC,NUMCPC,LINDPC"
                DTP = Datos.Sel(W)
                ' Delivery lines not yet fully assigned by quantity or by weight; ISNULL treats
                ' missing counters as zero in the filter.
                W = "SELECT NUMDEN, LINDEN, ARTDEN, CANDEN, PESDEN, ASIDEN, ASIPESDEN, LOTDEN, CA2DEN FROM DEN WHERE NUMDEN = " & Valor(WNUMCEN) & " AND " + _
                     "(ISNULL(ASIDEN,0) < ISNULL(CANDEN,0) OR ISNULL(ASIPESDEN,0) < ISNULL(PESDEN,0))" + " ORDER BY LINDEN"
                DT = Datos.Sel(W)
                For Each rp In DTP.Tables(0).Rows
                    For Each re In DT.Tables(0).Rows
                        ' Matching is by article only, so one delivery line can be split over
                        ' several order lines and one order line can draw from several delivery
                        ' lines.
                        If re!ARTDEN = rp!CODDPC Then
                            QuitarNulos(re, Verdadero)
                            ' Quantity to serve is the order's pending amount capped by the
                            ' delivery's unassigned amount: ordered 10, served 4, delivered 5 with
                            ' none assigned gives lp = 6, capped to 5.
                            lp = rp!CANDPC - rp!CA1DPC
                            If lp > re!CANDEN - re!ASIDEN Then lp = re!CANDEN - re!ASIDEN
                            lc = rp!PESDPC - rp!PE1DPC
                            ' And binds before Or, so the weight becomes the delivery's unassigned
                            ' weight either when the order line has no weight but quantity is
                            ' served, or when the order's pending weight exceeds what the delivery
                            ' still has.
                            If rp!PESDPC = 0 And lp > 0 Or lc > re!PESDEN - re!ASIPESDEN Then lc = re!PESDEN - re!ASIPESDEN
                            If lp > 0 Or lc > 0 Then
                                ' Lot and CA2 value of this delivery line are placed in the shared
                                ' fields just before the link call.
                                Comun_Publico.Comm_Par4 = re!LOTDEN
                                Comun_Publico.Comm_Par5 = re!CA2DEN
                                ' Builds a pipe-separated command linking this order line
                                ' (document, type, number, line) to an ALB type 0 CAC note,
                                ' passing lp through Valor_00, the note number from VA2CPC and the
                                ' weight lc.
                                Procesa_Funcion("(FUN-ENLACE-C-A=CPC|" & rp!DOCDPC & "|" & rp!TIPDPC & "|CAC|ALB|0|" & rp!CDCDPC & "|" & rp!CDCDPC & _
     "||||||||||||||E||||N||" & Date.Today & "|" & rp!LINDPC & "|" & Valor_00(lp) & "|" & TextoText("VA2CPC") & "|A|0||" & Valor(lc) & ")")
                                ' Only the two assignment columns are written back for the
                                ' delivery line.
                                re!ASIDEN = re!ASIDEN + lp
                                re!ASIPESDEN = re!ASIPESDEN + lc
                                Datos.Graba("DEN", re, "S", "", Falso, "", "ASIDEN,ASIPESDEN")
                                ' The order row is updated in memory so later delivery lines in
                                ' the same pass see the reduced pending amount.
                                rp!CA1DPC = rp!CA1DPC + lp
                                rp!PE1DPC = rp!PE1DPC + lc
                                ExistePedPnd = True
                            End If
                            ' Graba_Docu runs whenever a matching line belongs to a different
                            ' order than the previous matching line.
                            If rp!DOCDPC <> SBDO Or rp!TIPDPC <> SBLI Or rp!CDCDPC <> Valor(SBCDC) Then
                                Call Graba_Docu(rp!DOCDPC, rp!TIPDPC, rp!CDCDPC, "CPC")
                            End If
                            SBDO = rp!DOCDPC
                            SBLI = rp!TIPDPC
                            SBCDC = rp!CDCDPC
                        End If
                    Next
                Next
            Loop While ExistePedPnd

            ' Runs Graba_Docu once more for the last order seen, if any line matched.
            If SBCDC <> "" Then
                Call Graba_Docu(SBDO, SBLI, SBCDC, "CPC")
            End If

            ' What is still unassigned after all orders were served is delivery beyond the pending
            ' orders, handled below as extra note lines.
            W = "SELECT * FROM DEN WHERE NUMDEN = " & Valor(WNUMCEN) & " AND " + _
           "(ISNULL(ASIDEN,0) < ISNULL(CANDEN,0) OR ISNULL(ASIPESDEN,0) < ISNULL(PESDEN,0))" + " ORDER BY LINDEN"
            DT = Datos.Sel(W)
            If DT.Tables(0).Rows.Count > 0 Then

                re = DT.Tables(0).Rows(0)
                QuitarNulos(re, Verdadero)

                ' Client data supplies the header fields of a new note and the tariff arguments
                ' for pricing.
                Dp = Datos.Get_Cli(Es_Publico, WCLICEN, "*", False)
                If Dp.Tables(0).Rows.Count = 0 Then
                    MsgBox("CLIENTE No existente en Procesa_Entrega")
                    Par_Tab.Columns("ST0").Caption = OQST
                    Exit Sub
                End If

                If Existe_Texto("VA2CPC") Then
                    ' Empty VA2CPC means no note exists yet: a new ALB header is numbered with
                    ' Contador_Acu, filled from the client, saved, and its number written back
                    ' into VA2CPC.
                    If Nada(TextoText("VA2CPC"), Verdadero) Then
                        ra0 = Datos.New_row("CAC")
                        ra0!DOCCAC = "ALB"
                        ra0!TIPCAC = "0"

                        ra0!NUMCAC = Contador_Acu(Es_Publico, , "G", 2)
                        ra0!CLICAC = Dp.Tables(0).Rows(0).Item("CODCLI")
                        ra0!FPACAC = Dp.Tables(0).Rows(0).Item("FPACLI")
                        ra0!AGECAC = Dp.Tables(0).Rows(0).Item("AGECLI")
                        ra0!DCOCAC = Dp.Tables(0).Rows(0).Item("DCOCLI")
                        ra0!DPPCAC = Dp.Tables(0).Rows(0).Item("DPPCLI")

                        ra0!DESCAC = Dp.Tables(0).Rows(0).Item("DESCLI")
                        ra0!IVACAC = Dp.Tables(0).Rows(0).Item("IVACLI")
                        ra0!REQCAC = Dp.Tables(0).Rows(0).Item("REQCLI")

                        ra0!DIECAC = Dp.Tables(0).Rows(0).Item("DIXCLI")

                        ra0!ESTCAC = "P"
                        ra0!FECCAC = Date.Today
                        ra0!HORCAC = Hora()
                        ra0!EMPCAC = Glo_Usu

                        QuitarNulos(ra0, Verdadero)
                        Datos.Graba("CAC", ra0, "A")


                        If Existe_Texto("VA2CPC") Then Texto("VA2CPC").Text = ra0!NUMCAC


                    Else
                        ' A note number already in VA2CPC must exist in CAC; otherwise the run
                        ' stops with the caption restored.
                        W = "SELECT * FROM CAC WHERE NUMCAC = " & Valor(TextoText("VA2CPC"))
                        Acu = Datos.Sel(W)
                        If Acu.Tables(0).Rows.Count > 0 Then
                            ra0 = Acu.Tables(0).Rows(0)
                        Else
                            MsgBox("ALBARAN No existente en Procesa_Entrega")
                            Par_Tab.Columns("ST0").Caption = OQST
                            Exit Sub
                        End If
                    End If
                Else

                    ' Without a VA2CPC field, the client's ALB type 0 note dated Glo_Hoy is reused
                    ' when one exists, else a new one is created as above.
                    W = "SELECT * FROM CAC WHERE DOCCAC = 'ALB' AND TIPCAC = '0' AND CLICAC = " & Dp.Tables(0).Rows(0).Item("CODCLI") & " AND FECCAC = '" & Glo_Hoy & "'"
                    Acu = Datos.Sel(W)
                    If Acu.Tables(0).Rows.Count > 0 Then
                        ra0 = Acu.Tables(0).Rows(0)
                    Else
                        ra0 = Datos.New_row("CAC")
                        ra0!DOCCAC = "ALB"
                        ra0!TIPCAC = "0"

                        ra0!NUMCAC = Contador_Acu(Es_Publico, , "G", 2)
                        ra0!CLICAC = Dp.Tables(0).Rows(0).Item("CODCLI")
                        ra0!FPACAC = Dp.Tables(0).Rows(0).Item("FPACLI")
                        ra0!AGECAC = Dp.Tables(0).Rows(0).Item("AGECLI")
                        ra0!DCOCAC = Dp.Tables(0).Rows(0).Item("DCOCLI")
                        ra0!DPPCAC = Dp.Tables(0).Rows(0).Item("DPPCLI")

                        ra0!DESCAC = Dp.Tables(0).Rows(0).Item("DESCLI")
                        ra0!IVACAC = Dp.Tables(0).Rows(0).Item("IVACLI")
                        ra0!REQCAC = Dp.Tables(0).Rows(0).Item("REQCLI")

                        ra0!DIECAC = Dp.Tables(0).Rows(0).Item("DIXCLI")

                        ra0!ESTCAC = "P"
                        ra0!FECCAC = Date.Today
                        ra0!HORCAC = Hora()
                        ra0!EMPCAC = Glo_Usu

                        QuitarNulos(ra0, Verdadero)
                        Datos.Graba("CAC", ra0, "A")

                    End If
                End If


                For Each re In DT.Tables(0).Rows
                    QuitarNulos(re, Verdadero)
                    rc = Datos.New_row("DAC")


                    POS = 10 + Datos.Max_Campo("DAC", "LINDAC", "DOCDAC = 'ALB' AND TIPDAC = '0' AND CDCDAC = " & ra0!NUMCAC, "")
                    rc!DOCDAC = "ALB"
                    rc!TIPDAC = "0"
                    rc!CDCDAC = ra0!NUMCAC
                    rc!LINDAC = POS

                    rc!CODDAC = re!ARTDEN
                    ' Quantity and weight are only the parts not yet assigned to orders.
                    rc!CANDAC = re!CANDEN - re!ASIDEN

                    rc!PESDAC = re!PESDEN - re!ASIPESDEN

                    rc!ALMDAC = re!ALMDEN
                    rc!DESDAC = re!DESDEN
                    rc!LOTDAC = re!LOTDEN
                    rc!CA2DAC = re!CA2DEN

                    ' Article data for pricing; DT1ART is read through ISNULL so a missing
                    ' discount comes back as 0.
                    DA0 = Datos.Get_Art(Es_Publico, re!ARTDEN, "CODART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART,UPCART,PMCART", False)

                    ' Price lookup runs before the total so TOTDAC is computed from the price and
                    ' discounts the line holds afterwards.
                    Call Precios("E", _
                           DA0.Tables(0).Rows(0).Item("CODART"), _
                           rc!CANDAC, _
                           WCLICEN, Date.Today, "", "CAC", "0", _
                           DA0.Tables(0).Rows(0).Item("PROART"), _
                           DA0.Tables(0).Rows(0).Item("FAMART"), _
                           DA0.Tables(0).Rows(0).Item("PV1ART"), _
                           DA0.Tables(0).Rows(0).Item("PV2ART"), _
                           DA0.Tables(0).Rows(0).Item("PV3ART"), _
                           DA0.Tables(0).Rows(0).Item("PV4ART"), _
                           DA0.Tables(0).Rows(0).Item("PV5ART"), _
                           DA0.Tables(0).Rows(0).Item("PV6ART"), _
                           DA0.Tables(0).Rows(0).Item("IVAART"), _
                           DA0.Tables(0).Rows(0).Item("UNCART"), _
                           DA0.Tables(0).Rows(0).Item("DT1ART"), _
                           Dp.Tables(0).Rows(0).Item("TARCLI"), _
                           Dp.Tables(0).Rows(0).Item("TTACLI"), _
                           rc!PREDAC, rc!DT1DAC, rc!DT2DAC, rc!DT3DAC, 0, _
                           Falso, _
                           "", _
                           Cadena(DA0.Tables(0).Rows(0).Item("IOFART")), Cadena(DA0.Tables(0).Rows(0).Item("FOFART")), WDIECEN, IdPantalla, Falso, 0, "", _
                           rc!ALMDAC)


                    rc!KOUDAC = re!KOUDEN

                    rc!TOTDAC = Total_Linea(rc, "DAC", 2)

                    ' With USAUPCARA set to "S", unit cost comes from the stock row for article,
                    ' warehouse and lot; otherwise from the article column named by TIPOCOS plus
                    ' "ART", so TIPOCOS "PMC" reads PMCART.
                    If Par("USAUPCARA") = "S" Then
                        Dim DS As DataSet
                        Dim Es_Publico_Ara As Boolean
                        DS = Datos.Get_Ara(Es_Publico_Ara, rc!CODDAC, rc!ALMDAC, rc!LOTDAC, "*", False)
                        If Not Es_Publico_Ara Then
                            rc!UPCDAC = DS.Tables(0).Rows(0).Item("UPCARA")
                        End If
                    Else
                        rc!UPCDAC = DA0.Tables(0).Rows(0).Item(Comun_Publico.Par("TIPOCOS") + "ART")
                    End If

                    QuitarNulos(rc, Verdadero)
                    ' The stock row for article, warehouse and lot is created when missing, before
                    ' the line is saved.
                    If Not Datos.Existe_Ara(rc!CODDAC, rc!ALMDAC, rc!LOTDAC) Then Datos.Crea_Ara(rc!CODDAC, rc!ALMDAC, rc!LOTDAC)

                    ' When OBLDCODOCU is "S", the article's CCOART and FASART are copied; if
                    ' either is empty both become "00000".
                    If Par("OBLDCODOCU") = "S" Then
                        Dim DS As DataSet
                        DS = Datos.Sel("SELECT CCOART, FASART FROM ART WHERE CODART = '" & Replace(rc!CODDAC, "'", "''") & "'")
                        rc!CCODAC = Cadena(DS.Tables(0).Rows(0).Item("CCOART"))
                        rc!FASDAC = Cadena(DS.Tables(0).Rows(0).Item("FASART"))
                        If Nada(rc!CCODAC) Or Nada(rc!FASDAC) Then
                            rc!CCODAC = "00000"
                            rc!FASDAC = "00000"
                        End If
                    End If

                    Datos.Graba("DAC", rc, "A")

                    ' The delivery line is marked fully assigned so later queries no longer pick
                    ' it up.
                    re!ASIDEN = re!CANDEN
                    re!ASIPESDEN = re!PESDEN
                    Datos.Graba("DEN", re, "S", "", Falso, "", "ASIDEN,ASIPESDEN")

                Next

                ' Note totals are recalculated once after all extra lines are added, then the user
                ' is warned about the surplus delivery.
                Call Actualiza_Totales_Doc("E", ra0!DOCCAC, ra0!TIPCAC, ra0!NUMCAC, -1, Verdadero, Verdadero)
                MiBeep(0, 0, "WARN.WAV")
                MsgBox("AVISO: Se entregaron más artículos de los pendientes de servir en pedidos de cliente", vbInformation)
            End If

            '16/07/2019 ME ABRE EL PEDIDO Y CUANDO VAS A GRABAR UN AVISO DE Qp CAC VA2CPC
            If TextoText("VA2CPC") <> "" Then
                ' Runs Graba_Docu on the note whenever VA2CPC holds a number, whether or not extra
                ' lines were added.
                Call Graba_Docu("ALB", "0", TextoText("VA2CPC"), "CAC")
            End If

            ' When the delivery form has the VA0CEN fields, the delivery is tied to the note as
            ' ALB, type 0, number VA2CPC, both on screen and in CEN.
            If Existe_Texto("VA0CEN") Then
                Texto("VA0CEN").text = "ALB"
                Texto("VA1CEN").text = "0"
                Texto("VA3CEN").text = Texto("VA2CPC").text
                Datos.Sql("UPDATE CEN SET VA0CEN = 'ALB', VA1CEN = '0', VA3CEN = " & Valor(TextoText("VA2CPC")) & " WHERE NUMCEN = " & Valor(WNUMCEN), , , Verdadero)
                ' The note takes SRECEN from the delivery form as its SRECAC.
                Datos.Sql("UPDATE CAC SET SRECAC = '" + Replace(TextoText("SRECEN"), "'", "''") + "' WHERE DOCCAC = 'ALB' AND TIPCAC = '0' AND NUMCAC = " & Valor(TextoText("VA2CPC")), , , Verdadero)
                ' Totals are refreshed, then the note is unlocked for the current user.
                Call Actualiza_Totales_Doc("E", Texto("VA0CEN").text, Texto("VA1CEN").text, Texto("VA3CEN").text, -1, No_Hagas_Activated, Verdadero)
                Call DesBloquea_Doc("CAC", Texto("VA0CEN").text, Texto("VA1CEN").text, Texto("VA3CEN").text, Glo_Usu, Falso, "")
            End If

        Else

            ' Size path: a new ALB type 0 header is always created, in the series given by
            ' parameter SER.
            ra0 = Datos.New_row("CDCTC")
            ra0!DOCCDCTC = "ALB"
            ra0!TIPCDCTC = "0"

            ra0!SERCDCTC = Par("SER")
            ' A blank SER parameter is reported and replaced by series "000".
            If Nada(Par("SER")) Then
                MsgBox("AVISO: El parámetro SER (serie/campaña) está en blanco")
                ra0!SERCDCTC = "000"
            End If
            ' Number is one above what Max_Campo returns within the series: a return of 57 gives
            ' 58.
            ra0!NUMCDCTC = 1 + Datos.Max_Campo("CDCTC", "NUMCDCTC", "SERCDCTC = '" & ra0!SERCDCTC & "'", "")
            ra0!CLICDCTC = WCLICEN
            ra0!DIECDCTC = WDIECEN
            ra0!FECCDCTC = Date.Today

            ra0!AGECDCTC = 1
            ra0!FPACDCTC = 1
            ra0!ESTCDCTC = "P"

            QuitarNulos(ra0, Verdadero)
            Datos.Graba("CDCTC", ra0, "A")

            POS = 0

            Dim SBMOD As String = ""
            Dim SBCOL As String = ""

            'ra0, ra1 rc, rt
            Dim rt As DataRow
            Dim ra1 As DataRow
            Dim DS1 As DataSet
            Dim DS2 As DataSet
            Dim DA1 As DataSet
            Dim DM0 As DataSet

            Dim PO As Integer

            Dim WMOD As String
            Dim WTAL As String
            Dim CC As Double

            ' Same repeat-until-no-assignment scheme as the other path, using quantities only.
            Do
                ExistePedPnd = False
                W = "SELECT * FROM DEN WHERE NUMDEN = " & Valor(WNUMCEN) & " AND ASIDEN < CANDEN" + " ORDER BY LINDEN"
                DT = Datos.Sel(W)
                For Each ra1 In DT.Tables(0).Rows
                    'AÑADIDO 22/11/2019
                    QuitarNulos(ra1, Verdadero)
                    WMOD = ra1!ARTDEN
                    ' Splits the delivered article into model, color and size position PO; when it
                    ' reports Es_Publico the line is skipped here and handled as a leftover below.
                    Call Ean_Modelo_Color_Talla(WMOD, SBMOD, SBCOL, PO, Es_Publico)
                    If Not Es_Publico Then
                        ' The "XX" placeholder becomes the two-digit size position, so PO 3
                        ' compares C03DDCTC with S03DDCTC, selecting this client's open orders
                        ' still short in that size, oldest first.
                        W = Replace("SELECT * FROM CDCTC, DDCTC WHERE ESTCDCTC < 'X' AND DOCCDCTC = 'PED' AND DOCCDCTC = DOCDDCTC AND TIPCDCTC = TIPDDCTC AND SERCDCTC = SERDDCTC AND NUMCDCTC = NUMDDCTC" + _
                            " AND CLICDCTC = " & Valor(WCLICEN) & " AND DIECDCTC = " & Valor(WDIECEN) & _
                            " AND MODDDCTC = '" + Replace(SBMOD, "'", "''") + _
                            "' AND COLDDCTC = '" + Replace(SBCOL, "'", "''") + _
                            "' AND CXXDDCTC > SXXDDCTC ORDER BY FECCDCTC,NUMCDCTC,LINDDCTC", _
                            "XXDDCTC", Format(PO, "00") + "DDCTC")
                        DS1 = Datos.Sel(W)
                        For Each rt In DS1.Tables(0).Rows
                            ' Served amount is the size's pending order quantity capped by the
                            ' delivery line's unassigned quantity.
                            CC = rt("C" & Format(PO, "00") + "DDCTC") - rt("S" & Format(PO, "00") + "DDCTC")
                            If CC > ra1!CANDEN - ra1!ASIDEN Then CC = ra1!CANDEN - ra1!ASIDEN
                            ra1!ASIDEN = ra1!ASIDEN + CC
                            ' Delivery line and order line are saved on each step, so the next
                            ' pass's queries see the progress.
                            Datos.Graba("DEN", ra1, "S")

                            rt("S" & Format(PO, "00") + "DDCTC") = rt("S" & Format(PO, "00") + "DDCTC") + CC
                            Datos.Graba("DDCTC", rt, "S")

                            ' One note line per model and color holds all sizes; an existing one
                            ' is reused, otherwise a new line copies warehouse, price and first
                            ' discount from the order line.
                            DS2 = Datos.Sel("SELECT * FROM DDCTC WHERE DOCDDCTC = 'ALB' AND TIPDDCTC = '0' AND SERDDCTC = '" & ra0!SERCDCTC & "' AND NUMDDCTC = " & ra0!NUMCDCTC &
                                " AND MODDDCTC = '" & Replace(SBMOD, "'", "''") & "' AND COLDDCTC = '" & Replace(SBCOL, "'", "''") & "'")

                            If DS2.Tables(0).Rows.Count = 0 Then
                                POS = POS + 10
                                rc = Datos.New_row("DDCTC")
                                rc!DOCDDCTC = ra0!DOCCDCTC
                                rc!TIPDDCTC = ra0!TIPCDCTC
                                rc!SERDDCTC = ra0!SERCDCTC
                                rc!NUMDDCTC = ra0!NUMCDCTC
                                rc!LINDDCTC = POS
                                rc!ALMDDCTC = rt!ALMDDCTC
                                rc!MODDDCTC = SBMOD
                                rc!COLDDCTC = SBCOL
                                rc!PREDDCTC = rt!PREDDCTC
                                rc!DT1DDCTC = rt!DT1DDCTC
                            Else
                                rc = DS2.Tables(0).Rows(0)
                            End If
                            QuitarNulos(rc, Verdadero)
                            ' Quantity is added into the column of this size, then line total and
                            ' total quantity are recalculated from all size columns.
                            rc("C" & Format(PO, "00") + "DDCTC") = rc("C" & Format(PO, "00") + "DDCTC") + CC
                            rc!TOTDDCTC = Total_Linea_Tyc(rc, "DDCTC")
                            rc!CANDDCTC = Cantidad_Linea_Tyc(rc, "DDCTC")
                            Datos.Graba("DDCTC", rc, "")
                            ExistePedPnd = True
                        Next

                    End If


                Next
            Loop While ExistePedPnd

            'AGO2019: A veces se efectúan más entregas de las que pide el cliente
            'O en el DEN hay más cantidades de las que pendientes de servir que hay

            '5/18: No pueden hacerse más entregas que las previstas con la herramienta.
            'GRABA ALBARAN SOLO CON LO QUE LE FALTA

            W = "SELECT * FROM DEN WHERE NUMDEN = " & Valor(WNUMCEN) & " AND ASIDEN < CANDEN" + " ORDER BY LINDEN"

            ' Remaining unassigned delivery quantity has no pending order and is added to the note
            ' as is.
            DT = Datos.Sel(W)
            If DT.Tables(0).Rows.Count > 0 Then
                For Each rc In DT.Tables(0).Rows

                    'AÑADIDO 22/11/2019
                    QuitarNulos(rc, Verdadero)

                    ' CC is taken before ASIDEN is raised, and the delivery line is saved before
                    ' rc is reused for the note line below.
                    CC = rc!CANDEN - rc!ASIDEN
                    rc!ASIDEN = rc!ASIDEN + CC
                    Datos.Graba("DEN", rc, "S")

                    Call Ean_Modelo_Color_Talla(rc!ARTDEN, SBMOD, SBCOL, PO, Es_Publico)

                    DS2 = Datos.Sel("SELECT * FROM DDCTC WHERE DOCDDCTC = 'ALB' AND TIPDDCTC = '0' AND SERDDCTC = '" & ra0!SERCDCTC & "' AND NUMDDCTC = " & ra0!NUMCDCTC &
                        " AND MODDDCTC = '" & Replace(SBMOD, "'", "''") & "' AND COLDDCTC = '" & Replace(SBCOL, "'", "''") & "'")

                    If DS2.Tables(0).Rows.Count = 0 Then
                        POS = POS + 10
                        rc = Datos.New_row("DDCTC")
                        rc!DOCDDCTC = ra0!DOCCDCTC
                        rc!TIPDDCTC = ra0!TIPCDCTC
                        rc!SERDDCTC = ra0!SERCDCTC
                        rc!NUMDDCTC = ra0!NUMCDCTC
                        rc!LINDDCTC = POS
                        ' New surplus lines take the warehouse from parameter WAL and the price
                        ' from the model's PV1MODE when the model is found.
                        rc!ALMDDCTC = Par("WAL")
                        rc!MODDDCTC = SBMOD
                        rc!COLDDCTC = SBCOL
                        DM0 = Datos.Get_Mode(Es_Publico, SBMOD, "*", False)
                        If Not Es_Publico Then rc!PREDDCTC = DM0.Tables(0).Rows(0).Item("PV1MODE")
                    Else
                        rc = DS2.Tables(0).Rows(0)
                    End If
                    QuitarNulos(rc, Verdadero)
                    rc("C" & Format(PO, "00") + "DDCTC") = rc("C" & Format(PO, "00") + "DDCTC") + CC
                    rc!TOTDDCTC = Total_Linea_Tyc(rc, "DDCTC")
                    rc!CANDDCTC = Cantidad_Linea_Tyc(rc, "DDCTC")
                    Datos.Graba("DDCTC", rc, "")
                Next

                ' The user is asked to adjust the note by hand since it now holds more than was
                ' ordered.
                MsgBox("AVISO: Deberá modificar el albarán manualmente. Se hacen más entregas que las cantidades de pedidos pendientes")

            End If

        End If

        ' Runs only when the company flag AGRIDIV is set, after either path.
        If Empresa("AGRIDIV") Then ''' 08/04/2025
            'REGULARIZAR DEN PARA PRODUCTOS PESADOS '''11/03/2025
            Dim DA As DataSet

            ' Finds lot stock rows for this delivery's lines whose entries minus exits are zero
            ' but which still have weight and a non-zero delivered quantity on a non-empty lot.
            DA = Datos.Sel("SELECT ARTARA, LOTARA, ALMARA FROM DEN INNER JOIN ARA ON ARTDEN = ARTARA AND LOTDEN = LOTARA AND ALMDEN = ALMARA WHERE " + _
                             "NUMDEN = " & Valor(WNUMCEN) & _
                            " AND (ENTARA-SALARA) = 0 AND CANDEN <> 0 AND LOTDEN <> ''" + _
                               " AND PESARA <> 0")
            For Each re In DA.Tables(0).Rows
                ' Each such lot is regularized with the "MERMA" reason.
                Regulariza_Stock(re!ARTARA, re!ALMARA, re!LOTARA, "MERMA", 0, 0, "", 0, -1, 0, Falso)
            Next
        End If


        ' Caption restored before printing, matching the early-exit branches.
        Par_Tab.Columns("ST0").Caption = OQST

        If Existe_Texto("VA2CPC") Then
            ' Prints the LISCAC report with the same selection passed twice, built from ALB, type
            ' 0 and the note number in VA2CPC.
            If Not Nada(Texto("VA2CPC").Text, Verdadero) Then Imprime(Par("LISCAC"), Quita_and(Construct("ALB", "{CAC.DOCCAC}", "A", Verdadero) + Construct("0", "{CAC.TIPCAC}", "A", Verdadero) + Construct(Texto("VA2CPC").Text, "{CAC.NUMCAC}", "N", Verdadero)), Quita_and(Construct("ALB", "{CAC.DOCCAC}", "A", Verdadero) + Construct("0", "{CAC.TIPCAC}", "A", Verdadero) + Construct(Texto("VA2CPC").Text, "{CAC.NUMCAC}", "N", Verdadero)), "", "", "", "", Falso, "", "", "", Falso, -1)
        End If

    End Sub

End Class
