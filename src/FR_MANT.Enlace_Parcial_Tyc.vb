Imports System.Security.Cryptography
Imports System.Management
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports cynonia_siete
Imports Newtonsoft.Json
Imports Meltavia.Datos
Imports Meltavia.tyc_tpv_complem
Imports WinSCP
Imports Microsoft.Kiota.Abstractions
Imports Cynonia.Tyc_Tieck_Ddtck

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Partially links one line of an order (PED) Doc-Tip-Ser-Num-Lin into a delivery note (ALB).
    ''' The size units C01 to C20 become a new detail line of an ALB dated today, either one found
    ''' or one created. The order line's served counts S01 to S20 grow by the same units. Eor_Fac
    ''' "E" works on the customer tables CDCTC/DDCTC; any other value uses CDPTC/DDPTC. Most failed
    ''' checks show a message and return before any ALB is written.
    ''' </summary>
    Private Sub Enlace_Parcial_Tyc(Doc As String, Tip As String, Ser As String, Num As String, Lin As String, Cli As String, Die As String, Fpa As String, Age As String, Com As String,
                                   C01 As String, C02 As String, C03 As String, C04 As String, C05 As String, C06 As String, C07 As String, C08 As String, C09 As String, C10 As String,
                                   C11 As String, C12 As String, C13 As String, C14 As String, C15 As String, C16 As String, C17 As String, C18 As String, C19 As String, C20 As String,
                                   DesdePantalla As Boolean, Automatico As Boolean, FechaValor As String, Ruptura As String, Eor_Fac As String, TipoDest As String, Pon_Estado_Z As Boolean)
        'ENLACE PARCIAL O ASIGNACIÓN PEDIDOS A CLIENTES

        Dim C(Comun_Publico.Max_Tallas) As Integer
        Dim DR, DDR As DataRow
        Dim I, J, Nal As Integer
        Dim DS, DSL, TMP As DataSet
        Dim W_Exi As Boolean
        Dim Generado As Boolean
        Dim DT, DT1, DT2 As DataTable

        '**************************************************************
        If Doc <> "PED" Then
            MsgBox("Enlace no permitido", vbOKOnly)
            Exit Sub
        End If
        '**************************************************************

        If TipoDest <> "0" And TipoDest <> "1" Then
            ' A TipoDest other than "0" or "1" falls back to the order's own type, so the ALB
            ' takes the same Tip as the source.
            TipoDest = Tip
        End If

        ' Constantes según doc modificado en Enlace_Parcial
        Dim Cad_E As String
        Dim Ftyc, Dedo, Eordo As String

        ' Ftyc is the detail table, Dedo the header table and Eordo the holder prefix (CLI or
        ' PRO). Every column name below is a prefix plus one of these: "C01" & "DDCTC" gives
        ' C01DDCTC.
        If Eor_Fac = "E" Then
            Ftyc = "DDCTC"
            Dedo = "CDCTC"
            Eordo = "CLI"
        Else
            Ftyc = "DDPTC"
            Dedo = "CDPTC"
            Eordo = "PRO"
        End If

        ' W_Exi comes back True when the source header is missing, as the message shows.
        DS = Get_Cab_Tyc(W_Exi, Doc, Tip, Ser, Num, Eor_Fac)
        If W_Exi Then
            MsgBox("AVISO: Documento origen no existe")
            Exit Sub
        End If

        '10/10/2023 PARA PEDIDOS WOOCOMMERCE. CAMBIAR ESTADO DE EN-TRAMITACION A EN TRAMITACION (wc-tramitacion). 26/10/2023 PARA WOOCOMMERCE POR REST
        If Mid(DS.Tables(0).Rows(0).Item("SRE" & Dedo), 1, 3) <> "CAR" And Mid(DS.Tables(0).Rows(0).Item("NRE" & Dedo), 1, 3) = "WEB" And InStr(DS.Tables(0).Rows(0).Item("NRE" & Dedo), "tramitacion") = 0 Then   '10/10/2023
            ' Reached only for a header whose SRE does not start with CAR, whose NRE starts with
            ' WEB and whose NRE lacks "tramitacion". The order state is changed through SRE2CDCTC,
            ' and NRE then gets "WEB wc-tramitacion", so linking another line of the same order
            ' skips this block.
            Dim TMK As DataSet
            Dim TMW As String = "SELECT DOCCDCTC, TIPCDCTC, SERCDCTC, NUMCDCTC, EMACLI, SRE2CDCTC FROM CDCTC INNER JOIN CLI ON CLICDCTC = CODCLI WHERE DOCCDCTC = '" & Doc & "' AND TIPCDCTC = '" & Tip & "' AND SERCDCTC = '" & Ser & "' AND NUMCDCTC = " & Num
            TMK = Sel(TMW)
            Cambia_Estado_Pedido_Woocommerce(Cadena(TMK.Tables(0).Rows(0).Item("SRE2CDCTC")), "tramitacion")   '23/09/2024 para nuevos estados

            '10/10/2023 - Cambio estado pedido woocommerce.
            Dim TMP2 As String
            TMP2 = "UPDATE CDCTC SET NRECDCTC = '" & "WEB wc-tramitacion" & "' WHERE DOCCDCTC = '" & TMK.Tables(0).Rows(0).Item("DOCCDCTC") & "' AND TIPCDCTC = '" & TMK.Tables(0).Rows(0).Item("TIPCDCTC") & "' AND SERCDCTC = '" & TMK.Tables(0).Rows(0).Item("SERCDCTC") & "' AND NUMCDCTC = '" & TMK.Tables(0).Rows(0).Item("NUMCDCTC") & "'"
            ' This write happens before the line and quantity checks, so it stays even when a
            ' later check stops the link.
            Sql(TMP2, "", False, True)
        End If

        If Eor_Fac = "E" Then
            ' Reads the single order line Lin from the detail table that matches Eor_Fac; here too
            ' W_Exi True means not found.
            DSL = Get_Ddctc(W_Exi, Doc, Tip, Ser, Num, Lin)
        Else
            DSL = Get_Ddptc(W_Exi, Doc, Tip, Ser, Num, Lin)
        End If
        If W_Exi Then
            MsgBox("AVISO: Línea origen no existe")
            Exit Sub
        End If
        If Eor_Fac = "E" Then
            ' A blocked customer line (BLQ "S") cannot be served; supplier lines have no such
            ' check here.
            If Cadena(DSL.Tables(0).Rows(0).Item("BLQDDCTC")) = "S" Then
                MsgBox("AVISO: Línea bloqueada para no servir. Desbloquee la línea primero para poder servir")
                Exit Sub
            End If
        End If

        ' Copies the twenty size arguments into C(1..Max_Tallas). Sizes above 20 stay 0, and
        ' arguments above Max_Tallas are ignored.
        For I = 1 To Max_Tallas
            If I = 1 Then C(I) = Valor(C01)
            If I = 2 Then C(I) = Valor(C02)
            If I = 3 Then C(I) = Valor(C03)
            If I = 4 Then C(I) = Valor(C04)
            If I = 5 Then C(I) = Valor(C05)
            If I = 6 Then C(I) = Valor(C06)
            If I = 7 Then C(I) = Valor(C07)
            If I = 8 Then C(I) = Valor(C08)
            If I = 9 Then C(I) = Valor(C09)
            If I = 10 Then C(I) = Valor(C10)
            If I = 11 Then C(I) = Valor(C11)
            If I = 12 Then C(I) = Valor(C12)
            If I = 13 Then C(I) = Valor(C13)
            If I = 14 Then C(I) = Valor(C14)
            If I = 15 Then C(I) = Valor(C15)
            If I = 16 Then C(I) = Valor(C16)
            If I = 17 Then C(I) = Valor(C17)
            If I = 18 Then C(I) = Valor(C18)
            If I = 19 Then C(I) = Valor(C19)
            If I = 20 Then C(I) = Valor(C20)
        Next
        ' J totals the units, and each size must fit in what is still pending (ordered C less
        ' served S). Example: C03 10 and S03 4 allow 6, so asking for 7 stops the whole link with
        ' no size linked.
        J = 0
        For I = 1 To Max_Tallas
            J = J + C(I)
            ' The per-size limit is not checked when Empresa("TYCLOYBE") is true.
            If Not Empresa("TYCLOYBE") Then 'En Tycloybe si se serviera de más se volverá a pedir de más
                If C(I) > DSL.Tables(0).Rows(0).Item("C" & Format(I, "00") & Ftyc) - DSL.Tables(0).Rows(0).Item("S" & Format(I, "00") & Ftyc) Then
                    MsgBox("Aviso: Talla " & Format(I, "00") & " se intentan servir " & C(I) & " unidades y sólo se pueden servir " & DSL.Tables(0).Rows(0).Item("C" & Format(I, "00") & Ftyc) - DSL.Tables(0).Rows(0).Item("S" & Format(I, "00") & Ftyc) & " unidades" & Chr(13) & "No se enlazará ninguna talla")
                    Exit Sub
                End If
            End If
        Next
        ' Zero units in all sizes makes no line.
        If J = 0 Then
            MsgBox("No se generó ninguna línea de albarán")
            Exit Sub
        End If

        ' miramos si está bloqueado el cliente al que se le va a servir
        If Eor_Fac = "E" Then
            ' Customers only. The holder checked is the order header's CLI, not the Cli argument;
            ' a blocked one ends the link, showing its AVICLI text.
            DT = Sel("SELECT BLQCLI, NOMCLI, AVICLI FROM CLI WHERE CODCLI = " & DS.Tables(0).Rows(0).Item("CLI" & Dedo)).Tables(0)
            If DT.Rows(0).Item("BLQCLI") = "S" Then
                MsgBox("Cliente " & DS.Tables(0).Rows(0).Item("CLI" & Dedo) & "  " & DT.Rows(0).Item("NOMCLI") & " bloqueado " & Chr(13) & DT.Rows(0).Item("AVICLI"))
                Exit Sub
            End If
        End If


        ' miramos la cabecera de la orden de fabricación a ver si se han servido ya
        If Eor_Fac = "E" Then
            ' Applies with parameter TYCFABRIC "S", a manufacturing number on the line and a user
            ' other than ALM. The units are checked against the cutting order DORTC row
            ' SERO/NUMO/LINO: per size, F less served S must cover C. Example: F05 20 and S05 15
            ' allow 5. A missing DORTC row only warns, and the link goes on.
            If Par("TYCFABRIC") = "S" And Not Nada(DSL.Tables(0).Rows(0).Item("NUMO" & Ftyc), True) And Glo_Usu <> "ALM" Then
                TMP = Sel("SELECT * FROM DORTC WHERE SERDORTC = '" & Cadena(DSL.Tables(0).Rows(0).Item("SERO" & Ftyc)) & "' AND NUMDORTC = " & Valor(DSL.Tables(0).Rows(0).Item("NUMO" & Ftyc)) & " AND LINDORTC = " & Valor(DSL.Tables(0).Rows(0).Item("LINO" & Ftyc)))
                If TMP.Tables(0).Rows.Count = 0 Then
                    MsgBox("AVISO: No existe la orden de corte de la línea de pedido " & DSL.Tables(0).Rows(0).Item("NUM" & Ftyc) & " línea " & DSL.Tables(0).Rows(0).Item("LIN" & Ftyc) & " Orden fabricación: " & DSL.Tables(0).Rows(0).Item("NUMO" & Ftyc) & " - línea fab.: " & DSL.Tables(0).Rows(0).Item("LINO" & Ftyc))
                Else
                    DR = TMP.Tables(0).Rows(0)
                    QuitarNulos(DR)
                    If Not Empresa("TYCLOYBE") Then 'En Tycloybe si se serviera de más se volverá a pedir de más
                        For I = 1 To Max_Tallas
                            If C(I) > TMP.Tables(0).Rows(0).Item("F" & Format(I, "00") & "DORTC") - DSL.Tables(0).Rows(0).Item("S" & Format(I, "00") & Ftyc) Then
                                MsgBox("Aviso: Talla " & Format(I, "00") & " se intentan servir " & C(I) & " unidades y en fabricación sólo hay asignadas " & TMP.Tables(0).Rows(0).Item("F" & Format(I, "00") & "DORTC") - DSL.Tables(0).Rows(0).Item("S" & Format(I, "00") & Ftyc) & " unidades" & Chr(13) & "No se enlazará ninguna talla")
                                Exit Sub
                            End If
                        Next
                    End If
                End If
            End If
        End If


        ' Montamos la condicion del select que busca si ya existe un albarán nuestro y si no lo existe lo creamos nuevo

        Dim Linea_Proviene_De As String
        ' Takes the first 18 characters of the line's origin key. The first ALB search keeps only
        ' ALBs having a line whose VDL starts with it.
        Linea_Proviene_De = Mid(Viene_De_Linea_TyC(DSL.Tables(0).Rows(0), Eordo), 1, 18)

        Dim TMX As DataSet
        Dim TMM As String
        Dim Cad_Cab As String

        '11/02/2020 -------------------------------------------------------------------- Selección
        TMM = "SELECT " & Dedo & ".* FROM " & Dedo & ", " & Ftyc & " WHERE EST" & Dedo & " NOT IN ('X','R') AND DOC" & Dedo & " = DOC" & Ftyc & " AND TIP" & Dedo &
        " = TIP" & Ftyc & " AND SER" & Dedo & " = SER" & Ftyc & " AND NUM" & Dedo & " = NUM" & Ftyc & " AND DOC" & Dedo & " = 'ALB' " &
        Construct(Date.Today, "FEC" & Dedo, "F") & " AND TIP" & Dedo & " = '" & TipoDest & "' AND " & Eordo & Dedo & " = " & DS.Tables(0).Rows(0).Item(Eordo & Dedo) &
        " AND DIE" & Dedo & " = " & DS.Tables(0).Rows(0).Item("DIE" & Dedo) &
        " AND AGE" & Dedo & " = " & DS.Tables(0).Rows(0).Item("AGE" & Dedo) &
        " AND VDL" & Ftyc & " LIKE '" & Linea_Proviene_De & "%'" &
        " ORDER BY EST" & Dedo & " DESC, NUM" & Dedo & " DESC"

        '----------------------------------------------------------------------3/12/2014--------------------------------------
        ' para que ordene primero lo establecido porque si no en las cascas coge el más bajo sin falta que esté establecido
        '                                                                       2/2/2015
        TMX = Sel(TMM)

        ' Crea is read at Sigue. False, or no row in TMX, creates a new header; True reuses the
        ' first row found.
        Dim Crea As Boolean
        ' An open ALB of today exists for the same holder, address, agent, type and origin. A
        ' visible ACUMULA field (not "X") holds the user's earlier answer. "S" reuses the ALB. "N"
        ' reuses it only when it is the ALB the order already points to (VA3); otherwise a new one
        ' is made.
        If TMX.Tables(0).Rows.Count > 0 Then
            If Existe_Texto("ACUMULA") And TextoText("ACUMULA") <> "X" Then
                If TextoText("ACUMULA") = "S" Then
                    DR = TMX.Tables(0).Rows(0)
                    Generado = False
                    GoTo Pasa
                End If
                If TextoText("ACUMULA") = "N" Then
                    If Valor(TextoText("VA3" & Dedo)) = Valor(TMX.Tables(0).Rows(0).Item("NUM" & Dedo)) Then
                        Texto("ACUMULA").Text = "S"
                        DR = TMX.Tables(0).Rows(0)
                        Generado = False
                        GoTo Pasa
                    Else
                        Crea = False
                        GoTo Sigue
                    End If
                End If
            End If
            ' Automatic runs and tasks reuse the first row without asking; the ORDER BY puts the
            ' highest state, then the highest number, first.
            If Automatico Or Ejecutando_Tarea Then
                DR = TMX.Tables(0).Rows(0)
                Generado = False
                GoTo Pasa
            End If
            ' No is the default button. Yes reuses the ALB and stores "S" in ACUMULA; No stores
            ' "N" and creates a new ALB.
            If vbYes = MsgBox("Existe el albarán " & TMX.Tables(0).Rows(0).Item("NUM" & Dedo) & " de este " & Eordo & " con fecha de hoy ¿Desea acumular en este mismo albarán?", vbYesNo + vbDefaultButton2) Then
                If Existe_Texto("ACUMULA") Then Texto("ACUMULA").Text = "S"
                DR = TMX.Tables(0).Rows(0)
                Generado = False
                GoTo Pasa
            Else
                If Existe_Texto("ACUMULA") Then Texto("ACUMULA").Text = "N"
                Crea = False
                GoTo Sigue
            End If
        Else
            '28/06/2019----------------------------------------------------------------------------------
            'Solicitan cambio de parámetro para CREA_NUEVO_ALBARÁN_POR_RUPTURA_FECHA_ENLACE
            '-------------------------------------------------------------------------------------------
            'Añado de nuevo a la select la ruptura por fechas                               '28/05/2012 <------------
            Cad_Cab = "SELECT " & Dedo & ".* FROM " & Dedo & ", " & Ftyc & ", MODE WHERE EST" & Dedo & " NOT IN ('X','R') AND DOC" & Dedo & " = DOC" & Ftyc & " AND TIP" & Dedo &
            " = TIP" & Ftyc & " AND SER" & Dedo & " = SER" & Ftyc & " AND NUM" & Dedo & " = NUM" & Ftyc & " AND MOD" & Ftyc & " = CODMODE AND DOC" & Dedo & " = 'ALB' " &
            Construct(Date.Today, "FEC" & Dedo, "F") & " AND TIP" & Dedo & " = '" & TipoDest & "' AND " & Eordo & Dedo & " = " & DS.Tables(0).Rows(0).Item(Eordo & Dedo) &
            " AND DIE" & Dedo & " = " & DS.Tables(0).Rows(0).Item("DIE" & Dedo) &
            " AND AGE" & Dedo & " = " & DS.Tables(0).Rows(0).Item("AGE" & Dedo)
            ' With Ruptura "S", the search also requires the same value date FEV, or a null FEV
            ' when FechaValor is empty, so different value dates go to different ALBs.
            If Ruptura = "S" Then                                                                                  '28/05/2012 <------------
                If FechaValor <> "" Then                                                                                 '28/05/2012 <------------
                    Cad_Cab = Cad_Cab & Construct(FechaValor, "FEV" & Dedo, "F")                  '28/05/2012 <------------
                Else
                    Cad_Cab = Cad_Cab & " AND FEV" & Dedo & " IS NULL "
                End If
            End If                                                      '28/05/2012 <------------

            Dim TMC As String = "SELECT MARMODE FROM MODE WHERE CODMODE = '" & DSL.Tables(0).Rows(0).Item("MOD" & Ftyc) & "'"
            TMX = Sel(TMC, "", "", True)
            Nada(Cadena(TMX.Tables(0).Rows(0).Item(0)))

            ' This second search ignores the line origin: any open ALB of today for the holder,
            ' address, agent and type. Crea True makes Sigue reuse a row found.
            TMM = Cad_Cab
            TMM = TMM & " ORDER BY EST" & Dedo & " DESC, NUM" & Dedo & " DESC"
            TMX = Sel(TMM)
            Crea = True
            ' When Empresa("TYCLOYBE") is true and a match exists, Yes creates a new ALB (Crea
            ' False) and No reuses the one found.
            If Empresa("TYCLOYBE") And TMX.Tables(0).Rows.Count > 0 Then
                If vbYes = MsgBox("Existe el albarán " & TMX.Tables(0).Rows(0).Item("NUM" & Dedo) & " ¿Desea crear un nuevo albarán para esta línea?", MsgBoxStyle.YesNo) Then
                    Crea = False
                Else
                    Crea = True
                End If
            End If
        End If

' Jumped to from the ACUMULA "N" and No answers with Crea False, so those always create.
Sigue:
        '-----------------------------------------------------------------------------------------------------------------------

        ' miramos si existe el albarán, y si no existe lo damos de alta
        If TMX.Tables(0).Rows.Count = 0 Or Not Crea Then
            ' The new header copies the order header, then is rekeyed. Series comes from parameter
            ' SER, or "000" when it is blank. Number is the highest NUM for that DOC, TIP and SER
            ' plus 1.
            DR = Copy_Row(DS.Tables(0).Rows(0), Dedo, Dedo)
            DR("DOC" & Dedo) = "ALB"
            DR("TIP" & Dedo) = TipoDest
            'El sq 2 o las que sean desaparecen a la hora de enlazar
            '07/11/2017 histórico
            DR("SER" & Dedo) = Par("SER")
            If Nada(Par("SER")) Then
                MsgBox("AVISO: El parámetro SER (serie/campaña) está en blanco")        '07/11/2017 histórico
                DR("SER" & Dedo) = "000"                                                '07/11/2017 histórico
            End If
            'FIN 07/11/2017

            '06/06/2017 por no saber el por qué se bloqueaba el índice
            DR("NUM" & Dedo) = Max_Campo(Dedo, "NUM" & Dedo, "DOC" & Dedo & " = '" & Cadena(DR("DOC" & Dedo)) & "' AND TIP" & Dedo & " = '" & Cadena(DR("TIP" & Dedo)) & "' AND SER" & Dedo & " = '" & Cadena(DR("SER" & Dedo)) & "'") + 1
            '-----------------------------------------------------------------------------------------------------------------

            DR(Eordo & Dedo) = Cli
            ' Holder, address, agent, payment and COM come from the arguments, not from the order
            ' header.
            DR("DIE" & Dedo) = Die
            DR("AGE" & Dedo) = Age
            DR("FPA" & Dedo) = Fpa
            DR("COM" & Dedo) = Com
            ' Dated today, with FEE equal to FEC, and state P.
            DR("FEC" & Dedo) = Date.Today
            DR("FEE" & Dedo) = DR("FEC" & Dedo)
            DR("EST" & Dedo) = "P"

            '27/11/2024----------------------------------------------------------------
            ' Secuencia Tyc Telnerel
            '   Enlace parcial de pedido de cliente -> Estado Z
            '   Impresión del albarán (Docfin) -> Estado P
            '   Albarán con salida firmada por el cliente -> Estado X
            '--------------------------------------------------------------------------

            If Pon_Estado_Z Then
                ' With Pon_Estado_Z, and only where TYCLOYBE is set and TYCCLUBS is not, the new
                ' header starts in state Z instead of P.
                If Empresa("TYCLOYBE") And Not Empresa("TYCCLUBS") Then
                    DR("EST" & Dedo) = "Z"
                End If
            End If

            ' FINAL 27/11/2024----------------------------------------------------------

            DR("EMP" & Dedo) = Glo_Usu
            ' Clears the VD fields on the new header.
            DR("VD0" & Dedo) = ""
            DR("VD1" & Dedo) = 0
            DR("VD2" & Dedo) = 0
            DR("VD3" & Dedo) = 0
            ' A type "1" ALB gets IVA and REQ "N".
            If TipoDest = "1" Then
                DR("IVA" & Dedo) = "N"
                DR("REQ" & Dedo) = "N"
            End If
            QuitarNulos(DR)
            Graba(Dedo, DR, "A")
            ' Generado is True only on this path; it decides the final message.
            Generado = True
        Else
            DR = TMX.Tables(0).Rows(0)
            Generado = False
        End If

Pasa:
        ' The order header points to its ALB through VA0-VA3. It is rewritten only when VA3
        ' differs from the ALB number, and Graba saves only those four columns. Example: VA3 150
        ' and ALB 151 rewrites all four.
        If DS.Tables(0).Rows(0).Item("VA3" & Dedo) <> DR("NUM" & Dedo) Then
            DS.Tables(0).Rows(0).Item("VA0" & Dedo) = DR("DOC" & Dedo)
            DS.Tables(0).Rows(0).Item("VA1" & Dedo) = DR("TIP" & Dedo)
            DS.Tables(0).Rows(0).Item("VA2" & Dedo) = DR("SER" & Dedo)
            DS.Tables(0).Rows(0).Item("VA3" & Dedo) = DR("NUM" & Dedo)
            Graba(Dedo, DS.Tables(0).Rows(0), "S", "", True, , "VA0" & Dedo & ",VA1" & Dedo & ",VA2" & Dedo & ",VA3" & Dedo)
        End If
        ' From the screen, the visible VA fields show the pointer just saved.
        If DesdePantalla Then
            If Existe_Texto("VA0" & Dedo) Then Texto("VA0" & Dedo).Text = DS.Tables(0).Rows(0).Item("VA0" & Dedo)
            If Existe_Texto("VA1" & Dedo) Then Texto("VA1" & Dedo).Text = DS.Tables(0).Rows(0).Item("VA1" & Dedo)
            If Existe_Texto("VA2" & Dedo) Then Texto("VA2" & Dedo).Text = DS.Tables(0).Rows(0).Item("VA2" & Dedo)
            If Existe_Texto("VA3" & Dedo) Then Texto("VA3" & Dedo).Text = DS.Tables(0).Rows(0).Item("VA3" & Dedo)
        End If
        Nal = 10 + Max_Campo(Ftyc, "LIN" & Ftyc, "SER" & Ftyc & " = '" & DR("SER" & Dedo) & "' AND NUM" & Ftyc & " = " & DR("NUM" & Dedo))
        ' The ALB line is a copy of the order line, rekeyed to the ALB header.
        DDR = Copy_Row(DSL.Tables(0).Rows(0), Ftyc, Ftyc)
        DDR("DOC" & Ftyc) = DR("DOC" & Dedo)
        DDR("TIP" & Ftyc) = DR("TIP" & Dedo)
        DDR("SER" & Ftyc) = DR("SER" & Dedo)
        DDR("NUM" & Ftyc) = DR("NUM" & Dedo)
        DDR("LIN" & Ftyc) = Nal
        If Eor_Fac = "E" Then
            ' A customer line is unblocked on the ALB.
            DDR("BLQ" & Ftyc) = "N"     'al estar ya enlazada ponemos la línea desbloqueada
        End If
        ' VDL records which order line this came from; its first 18 characters are what the first
        ' ALB search matches.
        DDR("VDL" & Ftyc) = Viene_De_Linea_TyC(DSL.Tables(0).Rows(0), Eordo)

        ' On the ALB line, ordered C holds the units served now and served S starts at 0. TOT and
        ' CAN are then computed from these.
        For I = 1 To Max_Tallas
            DDR("C" & Format(I, "00") & Ftyc) = C(I)
        Next
        For I = 1 To Max_Tallas
            DDR("S" & Format(I, "00") & Ftyc) = 0
        Next
        DDR("TOT" & Ftyc) = Total_Linea_Tyc(DDR, Ftyc)
        DDR("CAN" & Ftyc) = Cantidad_Linea_Tyc(DDR, Ftyc)
        DDR("VDL" & Ftyc) = Viene_De_Linea_TyC(DSL.Tables(0).Rows(0), Eordo)
        QuitarNulos(DDR)
        ' Ha_Grabado, passed to Graba, gates everything below, so the order line is only updated
        ' when the insert went through.
        Graba(Ftyc, DDR, "A", "", Ha_Grabado)

        If Ha_Grabado Then
            ' Customers only. ActLin_Ddctc_Ddptc runs twice. First the order line, with C set to
            ' the units served, against an empty clone of the ALB line table, with
            ' "NO-TOCAR-DORTC". Then the empty clone against the new ALB line.
            If Eor_Fac = "E" Then ' Revisión (aquí antes estaba puesto el Eordo)
                Dim DT4 As DataTable
                DT4 = DDR.Table.Clone
                DT1 = Convierte_Row_Table(DSL.Tables(0).Rows(0))
                For I = 1 To Max_Tallas
                    DT1.Rows(0).Item("C" & Format(I, "00") & Ftyc) = C(I)
                Next
                DT2 = Convierte_Row_Table(DDR)
                ActLin_Ddctc_Ddptc(DT1, DT4, Eor_Fac, "NO-TOCAR-DORTC") ' Revisión (aquí antes estaba puesto el Eordo)
                ActLin_Ddctc_Ddptc(DT4, DT2, Eor_Fac)
            End If

            ' Cad_E collects the S column names, so Graba saves only the served counts of the
            ' order line. The trailing comma is cut after the loop; with Max_Tallas 2 it is
            ' "S01DDCTC,S02DDCTC".
            Cad_E = ""
            ' actualiza la línea de pedido
            For I = 1 To Max_Tallas
                Cad_E = Cad_E & "S" & Format(I, "00") & Ftyc & ","
                ' Each served count grows by the units linked: S02 4 plus C(2) 3 gives 7.
                DSL.Tables(0).Rows(0).Item("S" & Format(I, "00") & Ftyc) = DSL.Tables(0).Rows(0).Item("S" & Format(I, "00") & Ftyc) + C(I)
                If DesdePantalla Then
                    If Existe_Texto("S" & Format(I, "00") & Ftyc) Then
                        ' The screen's S fields change only when the screen shows this same order
                        ' line.
                        If Texto("LIN" & Ftyc).Text = DSL.Tables(0).Rows(0).Item("LIN" & Ftyc) Then
                            Texto("S" & Format(I, "00") & Ftyc).Text = DSL.Tables(0).Rows(0).Item("S" & Format(I, "00") & Ftyc)
                        End If
                    End If
                End If
            Next
            QuitarNulos(DDR)
            Cad_E = Mid(Cad_E, 1, Len(Cad_E) - 1)
            Graba(Ftyc, DSL.Tables(0).Rows(0), "S", "", , , Cad_E)
        End If

        ' The ALB totals are recomputed, passing IMPOP from the order header. DR becomes the row
        ' returned, whose NUM the message shows.
        DR = Actualiza_Totales_Doc_Tyc(Eor_Fac, DR("DOC" & Dedo), DR("TIP" & Dedo), DR("SER" & Dedo), DR("NUM" & Dedo), 0, DS.Tables(0).Rows(0).Item("IMPOP" & Dedo))
        ' Only a newly created ALB is reported, and never in automatic runs or tasks.
        If Not Automatico And Not Ejecutando_Tarea Then
            If Generado Then MsgBox("Se ha generado el albarán número " & DR("NUM" & Dedo))
        End If
    End Sub


End Class
