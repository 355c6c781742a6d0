Imports Meltavia.Comun_Publico
Imports Meltavia.Datos
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.String
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Region "Albaranes General DFP"


    'Modificado 15/04/2025
    Private Sub Genera_Albaran_Desde_Dfp(FecIni As String, FecFin As String, CliIni As String, CliFin As String, CcoIni As String, CcoFin As String, FasIni As String, FasFin As String)
        Dim Dr_Alb As DataRow
        Dim Secuencia As Integer
        Dim IdTar As String
        Dim Ds_Alb, Ds_DfpX As DataSet
        Dim Dr_Alb_Dfp As DataRow
        Dim Sql As String
        Dim Nre As String
        Dim Dr As DataRow
        Dim Dr_Dak As DataRow
        Dim DesArt As String
        Dim DesArt_Art As String
        Dim SinDes As Boolean
        Dim Sesion As Boolean
        Dim Dr_Art As DataSet
        Dim CCliAlb, CFecAlb As String
        Dim Cadena_Err As String
        Dim Gestar_Tarifas_Especiales As Boolean
        Dim GesIva As Boolean
        Dim TipIva As String
        Dim PorIva As String
        Dim Dr1_Aux As Double
        Dim Dr1_Esp As Boolean

        ' Albi keeps the number of the first delivery note created in this run and Albf the number
        ' of the last. Both stay 0 until a note is created, and the final message reads them.
        Dim Albi As Integer
        Dim Albf As Integer

        Albi = 0
        Albf = 0

        'Lista de los clientes a facturar
        Dim Sql_Cli As String
        Dim DS_Cli As DataSet
        ' DISTINCT runs over every selected column, PMATCCO included. A customer whose cost
        ' centres in range carry two different PMATCCO values therefore appears twice. On the
        ' second pass the note already exists under the same Nre, so that pass only warns.
        Sql_Cli = "SELECT DISTINCT CLICCO, NOMCLI, FPACLI, AGECLI, DCOCLI, DPPCLI, DESCLI, IVACLI, REQCLI, DIXCLI, PMATCCO " &
                    "FROM CCO INNER JOIN CLI ON CLICCO = CODCLI " &
                    "WHERE " & Quita_and(Construct(CcoIni & ":" & CcoFin, "CODCCO", "A") _
                                         & Construct(CliIni & ":" & CliFin, "CLICCO", "N"))

        DS_Cli = Sel(Sql_Cli)

        For Each Dr_Clientes As DataRow In DS_Cli.Tables(0).Rows

            ' The reference depends only on the date range, not on the customer. Running the same
            ' range again rebuilds the same Nre, and the check below then finds each note created
            ' the first time.
            Nre = "DFP" & formato(FecIni, "yyyymmdd") & ":" & formato(FecFin, "yyyymmdd")

            'Comprobar que ya no se ha generado ese albarán
            Dim Sql_Comprobar As String
            Dim Dt_Comprobar As DataTable
            ' A customer counts as done when any of its CAC rows already carries this reference.
            ' It is then warned about and skipped, and nothing new is written for it.
            Sql_Comprobar = "SELECT * FROM CAC WHERE CLICAC = " & Dr_Clientes("CLICCO") & " AND NRECAC = '" & Nre & "'"
            Dt_Comprobar = Sel(Sql_Comprobar).Tables(0)

            If Dt_Comprobar.Rows.Count > 0 Then
                MsgBox("AVISO: Albarán del cliente " & Dr_Clientes("NOMCLI") & " referencia " & Nre & " ya había sido generado")
            Else

                ' Called once for each customer that gets past the duplicate check. It is paired
                ' with the single Rnormal after the loop.
                Rarena()
                'cojer los datos 
                'SEGUNDO.. la tariff coge todos los datos de las dfp de la tabla cfp puesto que ahi tengo el precio que se calculo al crear la dfp
                Sql = "SELECT CCODFP, FASDFP, DESDFP, MAX(KOUDFP) AS KOUDFP, MAX(CPOCCO) AS CPOCCO, MAX(CLICCO) AS CLICCO, SUM(CANDFP) AS CANTIDAD, SUM(PESDFP) AS PESO, SUM(TOTDFP) AS TOTDFP, MAX(CODDFP) AS CODDFP, " &
                    "MAX(FAMART) AS FAMART, MAX(PV1ART) AS PV1ART, MAX(PV2ART) AS PV2ART, MAX(PV3ART) AS PV3ART, MAX(PV4ART) AS PV4ART, MAX(PV5ART) AS PV5ART, MAX(PV6ART) AS PV6ART, " &
                    "MAX(MG1ART) AS MG1ART, MAX(MG2ART) AS MG2ART, MAX(MG3ART) AS MG3ART, MAX(MG4ART) AS MG4ART, MAX(MG5ART) AS MG5ART, MAX(MG6ART) AS MG6ART, " &
                    "MAX(IVAART) AS IVAART, MAX(UNCART) AS UNCART, MAX(DT1ART) AS DT1ART, MAX(IOFART) AS IOFART, MAX(FOFART) AS FOFART, " &
                    "MAX(TARCLI) AS TARCLI, MAX(TTACLI) AS TTACLI " &
                    " FROM VI_CFP_DFP INNER JOIN ART ON CODART = CODDFP " &
                    "INNER JOIN CCO ON CCODFP = CODCCO " &
                    "INNER JOIN CLI ON CLICCO = CODCLI WHERE "
                ' Every condition is limited to the current customer, so each delivery note built
                ' below holds only that customer's lines.
                Sql = Sql & Quita_and(Construct(FecIni & ":" & FecFin, "FECCFP", "F"))
                Sql = Sql & Construct(CcoIni & ":" & CcoFin, "CCODFP", "A")
                Sql = Sql & Construct(FasIni & ":" & FasFin, "FASDFP", "A")
                Sql = Sql & Construct(Dr_Clientes("CLICCO"), "CLICCO", "N")
                Sql = Sql & " AND TOTDFP <> 0 "
                ' Lines with the same centre, phase, description and price are merged into one
                ' row, with quantity, weight and total summed. The other columns are taken with
                ' MAX. A group whose quantity and weight both add up to zero is dropped.
                Sql = Sql & " GROUP BY CCODFP, FASDFP, DESDFP, PREDFP HAVING SUM(CANDFP) <> 0 OR SUM(PESDFP) <> 0 "
                Ds_DfpX = Sel(Sql)

                'Entra cliente
                If Ds_DfpX.Tables(0).Rows.Count Then

                    'Comprobar los albaranes proveedor pendientes que tiene el cliente
                    Sql = "SELECT COUNT(*)   " &
                          "FROM VI_CAP_DAP INNER JOIN ART ON CODART = CODDAP " &
                          "INNER JOIN CCO ON CCODAP = CODCCO " &
                          "INNER JOIN CLI ON CLICCO = CODCLI WHERE "
                    Sql = Sql & Quita_and(Construct(FecIni & ":" & FecFin, "FECCAP", "F"))
                    Sql = Sql & Construct(CcoIni & ":" & CcoFin, "CCODAP", "A")
                    Sql = Sql & Construct(FasIni & ":" & FasFin, "FASDAP", "A")
                    Sql = Sql & Construct(Dr_Clientes("CLICCO"), "CLICCO", "N")
                    Sql = Sql & " AND TOTDAP <> 0 AND ESTCAP <> 'X' "
                    ' The query returns a single COUNT value. Pending supplier notes only raise a
                    ' warning, and the note is created anyway.
                    If Sel(Sql).Tables(0).Rows(0).Item(0) > 0 Then
                        MsgBox("AVISO Existen albaranes de proveedor pendientes del cliente " & Dr_Clientes("NOMCLI") & " y centros " & CcoIni & "-" & CcoFin)
                    End If

                    Dr_Alb = New_row("CAC")
                    Dr_Alb.Item("DOCCAC") = "ALB"
                    Dr_Alb.Item("TIPCAC") = "0"
                    ' The note number comes from Contador_Acu before anything is saved. The first
                    ' number taken sets Albi, and each later one overwrites Albf.
                    Dr_Alb.Item("NUMCAC") = Contador_Acu(Sesion, , "G", 2)
                    If Albi = 0 Then Albi = Dr_Alb.Item("NUMCAC")
                    Albf = Dr_Alb.Item("NUMCAC")


                    ' The customer is taken from the first grouped row. It always equals the
                    ' current customer, because the query filtered on CLICCO.
                    Dr_Alb.Item("CLICAC") = Ds_DfpX.Tables(0).Rows(0).Item("CLICCO")
                    Dr_Alb.Item("FPACAC") = Dr_Clientes("FPACLI")
                    Dr_Alb.Item("AGECAC") = Dr_Clientes("AGECLI")
                    Dr_Alb.Item("DCOCAC") = Dr_Clientes("DCOCLI")
                    Dr_Alb.Item("DPPCAC") = Dr_Clientes("DPPCLI")
                    Dr_Alb.Item("DESCAC") = Dr_Clientes("DESCLI")
                    Dr_Alb.Item("IVACAC") = Dr_Clientes("IVACLI")
                    Dr_Alb.Item("REQCAC") = Dr_Clientes("REQCLI")
                    Dr_Alb.Item("DIECAC") = Dr_Clientes("DIXCLI")
                    Dr_Alb.Item("ESTCAC") = "P"


                    ' The note is dated at the end of the range. Precios later receives this same
                    ' date for tariff lookups.
                    Dr_Alb.Item("FECCAC") = FecFin
                    Dr_Alb.Item("HORCAC") = Hora()
                    Dr_Alb.Item("NRECAC") = Nre
                    Dr_Alb.Item("EMPCAC") = Glo_Usu

                    QuitarNulos(Dr_Alb)
                    ' The header is written before its lines. Actualiza_Totales_Doc recomputes its
                    ' totals once every line has been saved.
                    Graba("CAC", Dr_Alb, "A", "")

                    ' Secuencia restarts at 0 for each note and rises by 10, so the lines are
                    ' numbered 10, 20, 30 and so on.
                    Secuencia = 0
                    Sql = ""

                    For Each Dr In Ds_DfpX.Tables(0).Rows

                        QuitarNulos(Dr)

                        Secuencia = Secuencia + 10

                        Dr_Dak = New_row("DAC")
                        Dr_Dak.Item("DOCDAC") = Dr_Alb.Item("DOCCAC")
                        Dr_Dak.Item("TIPDAC") = Dr_Alb.Item("TIPCAC")
                        Dr_Dak.Item("CDCDAC") = Dr_Alb.Item("NUMCAC")
                        Dr_Dak.Item("LINDAC") = Secuencia

                        ' An empty article code is replaced with "-". That value is both stored on
                        ' the line and used for the Get_Art lookup.
                        DesArt = Cadena(Dr.Item("CODDFP"))
                        If DesArt = "" Then DesArt = "-"
                        Dr_Dak.Item("CODDAC") = DesArt
                        Dr_Dak.Item("KOUDAC") = Dr.Item("KOUDFP")
                        Dr_Dak.Item("CANDAC") = Dr.Item("CANTIDAD")
                        Dr_Dak.Item("PESDAC") = Dr.Item("PESO")
                        Dr_Dak.Item("CCODAC") = Dr.Item("CCODFP")
                        Dr_Dak.Item("FASDAC") = Dr.Item("FASDFP")
                        Dr_Dak.Item("ALMDAC") = Par("WAL") 'No se sabe con qué almacén ha sido facturado, se toma el almacén por defecto
                        Dr_Dak.Item("DESDAC") = Dr.Item("DESDFP")


                        Dr_Art = Get_Art(SinDes, DesArt)

                        ' When SinDes is set, DesArt_Art stays empty. Any non-empty DESDFP then
                        ' differs from it and goes to the margin branch below.
                        If SinDes Then
                            DesArt_Art = ""
                        Else
                            DesArt_Art = Dr_Art.Tables(0).Rows(0).Item("DESART")
                        End If

                        ' Visual Basic keeps the value of a variable declared without an
                        ' initializer inside a loop from one pass to the next. The explicit reset
                        ' stops one line's price or discounts from carrying over to the next line.
                        Dim Dr1_Pre, Dr1_DT1, Dr1_DT2, Dr1_DT3 As Double
                        Dr1_Pre = 0 : Dr1_DT1 = 0 : Dr1_DT2 = 0 : Dr1_DT3 = 0

                        'Con ACUERDO se buscan los totales por si se ha modificado el importe en la DFP
                        If Dr_Clientes("PMATCCO") <> 0 Then
                            'Si el centro de coste tiene PMATCCO quiere decir que al obra les facturamos el % de materiales (al costo de los materiales)
                            Dr1_Pre = (Dr.Item("TOTDFP") / If(Dr.Item("KOUDFP") = "K", Dr.Item("PESO"), Dr.Item("CANTIDAD"))) * (1 + (Dr_Clientes("PMATCCO") / 100))
                            'Si no, buscamos el total si el articulo va a capitulo, si no es así quiere decir que el total de la linea es el que queremos buscar
                        ElseIf Dr.Item("DESDFP") <> DesArt_Art Then
                            'Si se le busca al Importe, si tiene precio al kilo, se le sumára MG al Precio al Kilo y seguramente despues se le suprima el descuento
                            If Dr.Item("KOUDFP") = "K" Then
                                ' TARCLI picks which of the six margins applies, and any other
                                ' value falls back to MG1ART. Dividing by PESO turns the grouped
                                ' total into a price per kilo.
                                Select Case Dr.Item("TARCLI").ToString
                                    Case "1"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("PESO")) * (1 + (Dr.Item("MG1ART") / 100))
                                    Case "2"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("PESO")) * (1 + (Dr.Item("MG2ART") / 100))
                                    Case "3"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("PESO")) * (1 + (Dr.Item("MG3ART") / 100))
                                    Case "4"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("PESO")) * (1 + (Dr.Item("MG4ART") / 100))
                                    Case "5"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("PESO")) * (1 + (Dr.Item("MG5ART") / 100))
                                    Case "6"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("PESO")) * (1 + (Dr.Item("MG6ART") / 100))
                                    Case Else
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("PESO")) * (1 + (Dr.Item("MG1ART") / 100))
                                End Select
                            Else
                                'Si tiene precio a la unidad, se le sumára MG al Precio a la unidad y seguramente despues se le suprimirá el descuento
                                Select Case Dr.Item("TARCLI").ToString
                                    Case "1"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("CANTIDAD")) * (1 + (Dr.Item("MG1ART") / 100))
                                    Case "2"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("CANTIDAD")) * (1 + (Dr.Item("MG2ART") / 100))
                                    Case "3"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("CANTIDAD")) * (1 + (Dr.Item("MG3ART") / 100))
                                    Case "4"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("CANTIDAD")) * (1 + (Dr.Item("MG4ART") / 100))
                                    Case "5"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("CANTIDAD")) * (1 + (Dr.Item("MG5ART") / 100))
                                    Case "6"
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("CANTIDAD")) * (1 + (Dr.Item("MG6ART") / 100))
                                    Case Else
                                        Dr1_Pre = (Dr.Item("TOTDFP") / Dr.Item("CANTIDAD")) * (1 + (Dr.Item("MG1ART") / 100))
                                End Select
                            End If
                            'Si es otro tipo de articulo quiere decir que debería admitir precios, y al estar en el capitulo correlo en cascada con él
                        Else
                            ' Only lines whose description matches the article's own description
                            ' are priced through Precios. The line stores the price and three
                            ' discounts left in Dr1_Pre, Dr1_DT1, Dr1_DT2 and Dr1_DT3 after this
                            ' call.
                            Precios("E", DesArt, Dr_Dak.Item("CANDAC"), Dr_Alb.Item("CLICAC"), Dr_Alb.Item("FECCAC"), Dr.Item("CPOCCO"), "CAC", 0, 0, Dr.Item("FAMART"),
                                    Dr.Item("PV1ART"), Dr.Item("PV2ART"), Dr.Item("PV3ART"), Dr.Item("PV4ART"), Dr.Item("PV5ART"), Dr.Item("PV6ART"), Dr.Item("IVAART"),
                                    Dr.Item("UNCART"), Dr.Item("DT1ART"), Dr.Item("TARCLI"), Dr.Item("TTACLI"), Dr1_Pre, Dr1_DT1, Dr1_DT2, Dr1_DT3, Dr1_Aux, Dr1_Esp,
                                    "", Cadena(Dr.Item("IOFART")), Cadena(Dr.Item("FOFART")),
                                    1, IdPantalla, , , , Dr_Dak.Item("ALMDAC"))
                        End If

                        Dr_Dak.Item("PREDAC") = Dr1_Pre
                        Dr_Dak.Item("DT1DAC") = Dr1_DT1
                        Dr_Dak.Item("DT2DAC") = Dr1_DT2
                        Dr_Dak.Item("DT3DAC") = Dr1_DT3
                        ' Total_Linea reads the row, so it must run after the price and discounts
                        ' are in place.
                        Dr_Dak.Item("TOTDAC") = Total_Linea(Dr_Dak, "DAC", 2)


                        QuitarNulos(Dr_Dak)
                        ' Each line is saved as soon as it is built. Header totals are brought up
                        ' to date only after the loop.
                        Graba("DAC", Dr_Dak, "A", "")
                    Next

                    'Actualizar totales de cabeceras y actualiza stocks si fuera el caso
                    Actualiza_Totales_Doc("E", Dr_Alb.Item("DOCCAC"), Dr_Alb.Item("TIPCAC"), Dr_Alb.Item("NUMCAC"), -1, No_Hagas_Activated, True)


                    'Aviso de cliente
                    Sql = Sql_Sel_Dr("SELECT AVICLI FROM CLI WHERE CODCLI = " & Dr_Alb.Item("CLICAC"), Cnn)
                    ' Sql is reused here to hold the customer's notice text. The message box
                    ' appears only when that text is not empty.
                    If Not Nada(Sql) Then
                        Sql = Cadena("Cliente " & Dr_Clientes("CLICCO") & " - " & Dr_Clientes("NOMCLI") & vbCrLf & Sql)
                        MsgBox(Sql, MsgBoxStyle.Information)
                    End If


                End If
            End If
        Next

        ' Called once, after every customer has been handled, including when none produced a note.
        Rnormal()

        ' Both counters stay 0 only when no customer produced a note. Otherwise the message
        ' reports the range from the first number to the last.
        If Albi = 0 And Albf = 0 Then
            MsgBox("No generó ningún albarán. Revise los parámetros de Fechas, Clientes, Centro de Coste y Fases para ver si incluyen todos los datos necesarios")
        Else
            MsgBox("Albaranes generados " & Albi & " al " & Albf)
        End If

    End Sub

#End Region

End Class
