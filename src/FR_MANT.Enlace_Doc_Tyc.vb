' Links source customer or supplier documents into new target documents of another type. It copies
' each chosen source header's detail lines under a separator line, then marks the source as
' linked. Enlace_Doc_Tyc walks the rows of DsIni in order and decides for each row whether it
' opens a new target or joins the open one. Each target is finished through Fin_creacion_doc_Tyc
' when the next one opens, and once more after the loop. A FAC target with a non-empty PAB also
' gets a type "1" partner document, held in factun, that takes part of the quantities or prices.
' Linked rows are deleted from DsIni, so a repeat pass through the Vuelve label sees only the rows
' held back before.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cdc_ini and Cdc_fin are overwritten below from Eor_Fac, so the values the caller passes in
    ''' them are not used. Eor_Fac "E" selects customer tables and any other value selects supplier
    ''' tables. Tipo_Enlace "U" lets several source rows share one target, and Forma_Enlace ("CLI",
    ''' "DIR" or "SRE") adds the key whose change forces a new one. A non-zero WParcial_Lin with a
    ''' non-zero WNum_Destino adds lines to an existing target instead of creating a header.
    ''' </summary>
    Private Sub Enlace_Doc_Tyc(ByVal Cdc_ini As String, ByVal Doc_ini As String, ByVal Tip_ini As String, ByVal Cdc_fin As String, ByVal Doc_fin As String, ByVal Tip_fin As String, ByVal Eor_Fac As String, ByVal Tipo_Enlace As String, ByVal Forma_Enlace As String, ByVal Clave_Fac As String, ByVal WImpresion As String, ByVal WRuptura As String, ByVal WDescuentos As String, ByVal Fecha As String, ByVal DsIni As DataSet, ByVal WParcial_Lin As String, ByVal WParcial_Can As String, ByVal WNum_Destino As String)
        Dim I As Short, J As Short
        Dim Boton(100) As Boolean, Texto_Ctrl(200) As Boolean
        Dim Validar_Linea As Boolean, Mensaje As Boolean, Automatico As Boolean
        Dim Reg_Mod_Det As DataRow
        Dim Contador As Double
        Dim Viene As Boolean, Enlazar As Boolean, Cambia As Boolean, Valida As Boolean
        Dim d_FAC As Double, d_NUM As String
        Dim VCod_Cli As Double, VSer_Cli As String, VTip_Factu As Double
        Dim VCod_Age As Double, VCod_Com As Double, VMod_Pag As Double
        Dim VPor_Dcto_Pp As Double, VPor_Dcto1 As Double, VPor_Dcto2 As Double, VPor_Dcto3 As Double
        Dim WSre_Cli As String
        Dim WSer_fin As String
        Dim WAl_Fa_Cli As String
        Dim WDdcIni As String, WDdcFin As String
        Dim Ds_Cli As DataSet
        Dim Ds_Dat As DataSet
        Dim DsTyc As DataSet
        Dim Dr_Det_Mod_All As DataSet
        Dim dr_Old As DataRow
        Dim dr_Cab As DataRow
        Dim Factura As DataRow
        Dim factun As DataRow
        Dim DrTyc As DataRow, DrTyc_pab As DataRow, DrTyc_Byf As DataRow
        Dim dr_Lin_Ori As DataTable
        Dim DT_Lin_Ori_Old As DataTable
        Dim DT_Lin_Ori_New As DataTable
        Dim WAuxiliar As String
        Dim Sql_DirEnt As String
        Dim Fecha_Max_Prov As Date
        ' Antiguo and Nuevo hold the first and last main target numbers, and Antigua_Abono and
        ' Nueva_Abono do the same for the type "1" partners. They set the print ranges at the end
        ' and show whether anything was generated.
        Dim Antiguo As String, Nuevo As String, Antigua_Abono As String, Nueva_Abono As String
        ' pab_ant is passed to Fin_creacion_doc_Tyc when a target is finished. It is -1 when the
        ' target took more than one source, and otherwise it is that source's number.
        Dim pab_ant As Double
        Dim pab_Acu As Double
        ' Sumap_Imp adds up the IMPOP of the sources marked SUMAP "S" in the open target. It is
        ' handed to Fin_creacion_doc_Tyc and reset to 0 for the next target.
        Dim Sumap_Imp As Double
        Dim Referencia_Linea As Double
        Dim Registro As String
        Dim Sql_Qws As String, WSql As String
        Dim Mens As Boolean, Mens_Ins As Boolean
        Dim Imprimir_Enlace As Boolean, Ruptura_Ali_Pro As Boolean, WRecoge_Descuentos As Boolean
        Dim Series_Desde_Presupuesto_FD As Boolean
        Dim VWParcial_Lin As Double, VWParcial_Can As Double, VWNum_Destino As Double
        Dim WParcial_Enl_Lin As Boolean, Albaran_Parcial As Boolean
        ' Sumap is True while a target is open and still has to be finished, either before the
        ' next one opens or after the loop.
        Dim Sumap As Boolean
        Dim Cont_Al As Integer
        ' d_ini_fac and d_ini_far count the units given to the main invoice and to the type "1"
        ' partner in the PABTIPO "03" split. Their ratio decides where the next unit goes.
        Dim d_ini_fac As Short, d_ini_far As Short
        Dim WDocIni As String, WSerIni As String
        Dim WDocFin As String, WTipFin As String, WSerFin As String, WNumFin As String
        Dim WFormaPagos As String, WFecIni As String, WCliIni As String, WNReferenciaINI As String
        Dim WTipFacturacion As String, WOpeForFacINI As String, WBultos As String, WAgentE As String
        Dim NCabini As String
        Dim WNumeroCabeceras As String, WOpeForFacFIN As String
        Dim Queda_pend As Boolean

        ' Mensaje is set only when the form has a GENDOC1 text box and both ACEPTAR and HER-SAL
        ' buttons. It controls the progress display and the disabling and restoring of controls.
        ' Automatico also needs PREGUNTA to be "S". It makes the run stop once the first target is
        ' finished and then show that target on tab 2.
        If Existe_Texto("GENDOC1") And Existe_Boton("ACEPTAR") And Existe_Boton("HER-SAL") Then
            Mensaje = True
            If Texto("PREGUNTA").Text = "S" Then
                Automatico = True
            End If
        End If

        d_ini_fac = 0
        d_ini_far = 0
        pab_Acu = 0
        Sql_Qws = ""

        Series_Desde_Presupuesto_FD = False

        ' For VELVIBEX, a blank CLAVE or "FD" turns on the date break and keeps the source date on
        ' ALB to FAC customer invoices. A TIC source always turns it off.
        If Empresa("VELVIBEX") Then
            ' Si es tic y viene de presupuesto no copiarle las series

            If (TextoText("CLAVE") = "") Or TextoText("CLAVE") = "FD" Then
                Series_Desde_Presupuesto_FD = True
            Else
                Series_Desde_Presupuesto_FD = False
            End If
            If Doc_ini = "TIC" Then Series_Desde_Presupuesto_FD = False

        End If

        ' Printing needs exactly "S". WRuptura turns on the payment, agent and COM breaks for any
        ' value other than "N".
        If WImpresion = "S" Then Imprimir_Enlace = True

        If WRuptura <> "N" Then Ruptura_Ali_Pro = True

        If WDescuentos <> "N" Then WRecoge_Descuentos = True
        WRecoge_Descuentos = True

        ' Both document types must be given. The check runs before anything is changed, so
        ' returning here leaves the form and the data as they were.
        If Nada(Doc_ini, False) Or Nada(Doc_fin, False) Then
            MsgBox("Debe seleccionar un tipo de documento inicial y final", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' All the work sits inside these two checks, so a DsIni that is Nothing or has no tables
        ' makes the method return without any message.
        If Not DsIni Is Nothing Then
            If DsIni.Tables.Count <> 0 Then
                ' The link date is checked against the blocked periods named by parameter
                ' FECHDOCCLI. When Ejecutando_Tarea is set, the refusal goes to Depura instead of
                ' a message box. Both exits come before any control is disabled, so nothing has to
                ' be restored.
                If Not Fecha_Permitida(Fecha, Traduce_Campos(Par("FECHDOCCLI"), False)) Then
                    If Ejecutando_Tarea Then
                        Depura("La fecha " & Fecha & " pertenece a un período bloqueado. Parámetro FECHDOCCLI", False)
                        Exit Sub
                    Else
                        MsgBox("La fecha " & Fecha & " pertenece a un período bloqueado. Parámetro FECHDOCCLI", MsgBoxStyle.Critical)
                        Exit Sub
                    End If

                End If

                ' Valor converts the partial line and quantity values, while the destination
                ' number goes through Val. Val reads only the leading digits of the string, so
                ' "120A" gives 120.
                VWParcial_Lin = Valor(WParcial_Lin)
                VWParcial_Can = Valor(WParcial_Can)
                VWNum_Destino = Val(WNum_Destino)

                ' WParcial_Enl_Lin marks a partial link. With a non-zero VWNum_Destino, each new
                ' group loads the existing target header instead of numbering and inserting a new
                ' one. A partial link also suppresses the final message and takes SRE and NBU from
                ' the SREPARCIAL and NBUPARCIAL fields.
                If VWParcial_Lin <> 0 Then WParcial_Enl_Lin = True

                ' The Enabled state of every button and text control is saved before they are all
                ' disabled. The saved state is restored on every early exit and at the end.
                ' Boton holds 101 entries and Texto_Ctrl holds 201, which bounds UBound(MBot) and
                ' UBound(MTxt).
                If Mensaje Then
                    For I = 1 To UBound(MBot) - 1
                        Boton(I) = MBot(I).Enabled
                    Next
                    For I = 1 To UBound(MBot) - 1
                        MBot(I).Enabled = False
                    Next
                    For I = 1 To UBound(MTxt) - 1
                        Texto_Ctrl(I) = MTxt(I).Enabled
                    Next
                    For I = 1 To UBound(MTxt) - 1
                        MTxt(I).Enabled = False
                    Next
                    Texto("EOR").Text = Eor_Fac
                End If

                ' The controls may already be disabled at this point, so they are restored before
                ' this early exit.
                If WParcial_Enl_Lin Then
                    If DsIni.Tables(0).Rows.Count = 0 Then
                        MsgBox("Documento origen no encontrado o no está pendiente", MsgBoxStyle.Critical)
                        If Mensaje Then
                            Restaura_Controles(Boton, Texto_Ctrl)
                        End If
                        Exit Sub
                    End If

                End If

                ' WAl_Fa_Cli is the column prefix of the party code, so column names are built by
                ' joining strings. For customers, "CLI" & "CDCTC" gives column CLICDCTC, and the
                ' customer record is read through fields such as BLQCLI and NOMCLI. Sql_DirEnt and
                ' WAuxiliar carry the same choice into the finishing call and the messages.
                If Eor_Fac = "E" Then
                    WAl_Fa_Cli = "CLI"
                    Sql_DirEnt = "CDCTC"
                    WAuxiliar = "Cliente "
                Else
                    WAl_Fa_Cli = "PRO"
                    Sql_DirEnt = "CDPTC"
                    WAuxiliar = "Proveedor "
                End If


                ' Any target type other than "0" or "1" becomes "0". The counter names and the
                ' IVA/REQ rules below expect one of these two values.
                If Tip_fin <> "0" And Tip_fin <> "1" Then
                    Tip_fin = "0"
                End If

                ' A single source row has nothing to group with, so the mode is forced to "E". In
                ' that mode every row takes the Else branch further down and gets its own target.
                If DsIni.Tables(0).Rows.Count = 1 Then Tipo_Enlace = "E"


                Antiguo = 0
                Nuevo = 0
                Antigua_Abono = 0
                Nueva_Abono = 0

                ' Source and target headers live in the same header table and detail table, and
                ' DOC, TIP, SER and NUM tell them apart. That is why the table names depend only
                ' on Eor_Fac.
                If Eor_Fac = "E" Then
                    Cdc_ini = "CDCTC"
                    WDdcIni = "DDCTC"
                    Cdc_fin = "CDCTC"
                    WDdcFin = "DDCTC"
                Else
                    Cdc_ini = "CDPTC"
                    WDdcIni = "DDPTC"
                    Cdc_fin = "CDPTC"
                    WDdcFin = "DDPTC"
                End If

                New_row(WDdcIni)
                New_row(WDdcFin)

                Rarena()

' Every pass, first or repeat, starts with cleared grouping keys. A row with a non-zero party code
' then differs from them and opens a new target. The 1900 date does the same for the date break.
Vuelve:
                Sumap_Imp = 0
                Fecha_Max_Prov = CDate("01/01/1900")
                VCod_Cli = 0
                VTip_Factu = 0
                VMod_Pag = 0
                VSer_Cli = ""
                VCod_Age = 0
                VCod_Com = 0
                VPor_Dcto_Pp = 0
                VPor_Dcto1 = 0
                VPor_Dcto2 = 0
                VPor_Dcto3 = 0
                WSre_Cli = ""

                Ds_Cli = Nothing
                Factura = Nothing
                factun = Nothing

                d_NUM = ""
                WSer_fin = ""


                ' Rows already linked are Deleted in DsIni, and the RowState checks skip them.
                ' Rows skipped for any other reason stay in DsIni and count as pending at the end.
                For Each dr_Old In DsIni.Tables(0).Rows
                    If Mensaje Then
                        If dr_Old.RowState <> DataRowState.Deleted Then
                            Msg1.Text = "Documento origen " & dr_Old("DOC" & Cdc_ini) & "-" & dr_Old("TIP" & Cdc_ini) & "-" & dr_Old("NUM" & Cdc_ini)
                            Mensaje_Ayuda = ""
                            iMensaje_Ayuda = 0
                            Application.DoEvents()
                        End If
                    End If

                    ' When Validar_Linea is True, the row is left alone in this pass. It is set
                    ' for a source in state "Z", a row with SEL "N", SRE "PM0" or "PM1", a missing
                    ' or blocked party, NRE "DEPOSITO", a FAC value that differs from Clave_Fac,
                    ' or a row held back for a later pass.
                    Validar_Linea = False

                    If dr_Old.RowState <> DataRowState.Deleted Then

                        QuitarNulos(dr_Old, True, False, "")

                        With dr_Old
                            If dr_Old("EST" & Cdc_ini) = "Z" Then
                                MsgBox("AVISO: Documento " & dr_Old("NUM" & Cdc_ini) & " en estado Z (Retenido)", MsgBoxStyle.OkOnly)

                                Validar_Linea = True
                            End If


                            If .Item("SEL") = "N" Then
                                Validar_Linea = True
                            End If

                            ' The target series is the source series for suppliers and parameter
                            ' SER for customers. A TIC target later replaces it with "T". The same
                            ' value feeds the header check in the numbering loops.
                            WSer_fin = dr_Old("SER" & Cdc_ini)

                            If Eor_Fac = "E" Then
                                WSer_fin = Par("SER")
                            End If

                            If Not Validar_Linea And (Cadena(dr_Old("SRE" & Cdc_ini)) = "PM0" Or Cadena(dr_Old("SRE" & Cdc_ini)) = "PM1") Then
                                Validar_Linea = True
                            End If

                            If Not Validar_Linea Then
                                If Eor_Fac = "E" Then
                                    ' Mens comes back True when the party is not found. When it is
                                    ' False, the first row of Ds_Cli supplies the BLQ, FAC, IVA
                                    ' and REQ values used later for this row.
                                    Ds_Cli = Get_Cli(Mens, dr_Old(WAl_Fa_Cli & Cdc_ini), "*", False)
                                Else
                                    Ds_Cli = Get_Pro(Mens, dr_Old(WAl_Fa_Cli & Cdc_ini), "*", False)
                                End If


                                If Mens Then
                                    MsgBox(WAuxiliar & dr_Old(WAl_Fa_Cli & Cdc_ini) & " no existe", MsgBoxStyle.Critical)
                                    Validar_Linea = True
                                ElseIf Ds_Cli.Tables(0).Rows(0)("BLQ" & WAl_Fa_Cli) = "S" Then
                                    MsgBox(WAuxiliar & dr_Old(WAl_Fa_Cli & Cdc_ini) & " " & Ds_Cli.Tables(0).Rows(0)("NOM" & WAl_Fa_Cli) & " bloqueado", MsgBoxStyle.Critical)
                                    Validar_Linea = True
                                End If

                            End If

                            ' Veo Nreferencia
                            If Cadena(dr_Old("NRE" & Cdc_ini)) = "DEPOSITO" Then
                                Validar_Linea = True
                            End If


                            If Not Validar_Linea Then
                                If Not Nada(Clave_Fac, False) Then
                                    ' When Clave_Fac is given, only parties whose FAC field
                                    ' matches it are linked.
                                    If Cadena(Ds_Cli.Tables(0).Rows(0)("FAC" & WAl_Fa_Cli) <> Clave_Fac) Then
                                        Validar_Linea = True
                                    End If
                                End If

                            End If

                            If Not Validar_Linea Then
                                ' Viene marks a change in the grouping fields. The date counts
                                ' only in the VELVIBEX FD case. Discounts and series count when
                                ' WRecoge_Descuentos is set. Payment, agent and COM count when
                                ' WRuptura is not "N". Without any of these options, only the
                                ' customer counts.
                                If Tipo_Enlace = "U" Then
                                    Viene = False

                                    If Ruptura_Ali_Pro Or WRecoge_Descuentos Or Series_Desde_Presupuesto_FD Then
                                        If Series_Desde_Presupuesto_FD And Fecha_Max_Prov <> dr_Old("FEC" & Cdc_ini) Then
                                            Viene = True
                                        End If

                                        If WRecoge_Descuentos And (VCod_Cli <> dr_Old(WAl_Fa_Cli & Cdc_ini) Or VSer_Cli <> Cadena(dr_Old("SER" & Cdc_ini)) Or VPor_Dcto_Pp <> Valor(dr_Old("PAB" & Cdc_ini)) Or VPor_Dcto1 <> Valor(dr_Old("DCO" & Cdc_ini)) Or VPor_Dcto2 <> Valor(dr_Old("DPP" & Cdc_ini)) Or VPor_Dcto3 <> Valor(dr_Old("DES" & Cdc_ini))) Then
                                            Viene = True
                                        End If

                                        If Ruptura_Ali_Pro And (VCod_Cli <> dr_Old(WAl_Fa_Cli & Cdc_ini) Or VSer_Cli <> Cadena(dr_Old("SER" & Cdc_ini)) Or VMod_Pag <> Valor(dr_Old("FPA" & Cdc_ini)) Or VCod_Age <> Valor(dr_Old("AGE" & Cdc_ini)) Or VCod_Com <> Valor(dr_Old("COM" & Cdc_ini))) Then
                                            Viene = True
                                        End If

                                    Else
                                        If VCod_Cli <> dr_Old(WAl_Fa_Cli & Cdc_ini) Then
                                            Viene = True
                                        End If
                                    End If

                                    ' Otra_Pasada is kept outside this method. While it is True
                                    ' and grouping is not by SRE, the first row of another party
                                    ' ends the loop early at SaltaVuelta. There the open target is
                                    ' finished, and a new pass over the remaining rows begins.
                                    If (Forma_Enlace <> "SRE" And (Otra_Pasada And VCod_Cli <> dr_Old(WAl_Fa_Cli & Cdc_ini))) Then
                                        GoTo SaltaVuelta
                                    End If

                                    ' The party is the same but the date, series, discount,
                                    ' payment, agent or COM differs. Instead of opening a second
                                    ' target now, the row is held back and Otra_Pasada asks for
                                    ' another pass. Example: two source rows of one customer have
                                    ' payment methods 1 and 2, and WRuptura is "S". The first row
                                    ' opens a target and the second is skipped. The repeat pass
                                    ' starts with cleared keys and opens a separate target for the
                                    ' second row.
                                    If (Viene And VCod_Cli = dr_Old(WAl_Fa_Cli & Cdc_ini)) Then
                                        Otra_Pasada = True
                                        Validar_Linea = True
                                    End If

                                End If

                            End If

                            Cambia = False

                            If Not Validar_Linea Then


                                ' Cambia decides whether this row opens a new target. In mode "U",
                                ' it does so when a break was found or when the Forma_Enlace key
                                ' changed, and the row's values then become the new grouping keys.
                                ' Otherwise the row's lines are added to the target that is
                                ' already open.
                                If Tipo_Enlace = "U" Then
                                    If Viene Or (Forma_Enlace = "CLI" And VCod_Cli <> dr_Old(WAl_Fa_Cli & Cdc_ini)) Or (Forma_Enlace = "DIR" And (VCod_Cli <> dr_Old(WAl_Fa_Cli & Cdc_ini) Or VTip_Factu <> Valor(dr_Old("DIE" & Cdc_ini)))) Or (Forma_Enlace = "SRE" And WSre_Cli <> Cadena(dr_Old("SRE" & Cdc_ini))) Then

                                        Fecha_Max_Prov = dr_Old("FEC" & Cdc_ini)
                                        VCod_Cli = dr_Old(WAl_Fa_Cli & Cdc_ini)
                                        VTip_Factu = Valor(dr_Old("DIE" & Cdc_ini))
                                        VSer_Cli = Cadena(dr_Old("SER" & Cdc_ini))
                                        VMod_Pag = Valor(dr_Old("FPA" & Cdc_ini))
                                        VCod_Age = Valor(dr_Old("AGE" & Cdc_ini))
                                        VCod_Com = Valor(dr_Old("COM" & Cdc_ini))
                                        VPor_Dcto_Pp = Valor(dr_Old("PAB" & Cdc_ini))
                                        VPor_Dcto1 = Valor(dr_Old("DCO" & Cdc_ini))
                                        VPor_Dcto2 = Valor(dr_Old("DPP" & Cdc_ini))
                                        VPor_Dcto3 = Valor(dr_Old("DES" & Cdc_ini))
                                        WSre_Cli = Cadena(dr_Old("SRE" & Cdc_ini))
                                        d_FAC = dr_Old("NUM" & Cdc_ini)
                                        Cambia = True
                                    End If
                                Else
                                    ' In any other mode every row gets its own target. For FAC,
                                    ' PAB is read here because the numbering step tests
                                    ' VPor_Dcto_Pp.
                                    If Doc_fin = "FAC" Then VPor_Dcto_Pp = Valor(dr_Old("PAB" & Cdc_ini))
                                    Cambia = True
                                End If


                                If Cambia Then
                                    ' Nuevo nuevo : En la mayoria de los casos tan solo habrá una factura de 
                                    ' abono , o una factura o ticket por cada documento de pedido o albaran
                                    If Sumap Then
                                        If Cont_Al > 1 Then
                                            pab_ant = -1
                                        Else
                                            pab_ant = d_NUM
                                        End If
                                        If Not (Doc_fin = "FAC" And Valor(Factura("PAB" & Cdc_fin)) = 100) Then

                                            Factura = Fin_creacion_doc_Tyc(Eor_Fac, Sql_DirEnt, Factura.Table.Rows(0)("DOC" & Cdc_fin), Factura.Table.Rows(0)("TIP" & Cdc_fin), Factura.Table.Rows(0)("SER" & Cdc_fin), Factura.Table.Rows(0)("NUM" & Cdc_fin), pab_ant, Sumap_Imp)
                                        End If
                                        If Doc_fin = "FAC" And Not Nada(Factura("PAB" & Cdc_fin), True) Then

                                            factun = Fin_creacion_doc_Tyc(Eor_Fac, Sql_DirEnt, factun.Table.Rows(0)("DOC" & Cdc_fin), factun.Table.Rows(0)("TIP" & Cdc_fin), factun.Table.Rows(0)("SER" & Cdc_fin), factun.Table.Rows(0)("NUM" & Cdc_fin), pab_ant, 0)

                                        End If

                                        Sumap = False

                                        Sumap_Imp = 0

                                        ' In automatic mode the run stops after the first target
                                        ' is finished. The rest of DsIni stays pending, and the
                                        ' method goes straight to showing that target.
                                        If Automatico Then GoTo 60500500

                                    End If


                                    ' For a partial link into VWNum_Destino, the existing header
                                    ' is loaded and its party must match the source row's party.
                                    ' New lines continue after the highest existing LIN. If that
                                    ' is 40, the separator gets 50 and the first copied line gets
                                    ' 60.
                                    If (WParcial_Enl_Lin Or Albaran_Parcial) And VWNum_Destino <> 0 Then
                                        'Buscar en la cabecera. Ver el proveedor o cliente que coincida

                                        DsTyc = Get_Cab(Mens, Doc_fin, Tip_fin, CStr(VWNum_Destino), Eor_Fac, "*", False)

                                        If Not Mens Then
                                            If WParcial_Enl_Lin Then
                                                If DsTyc.Tables(0).Rows(0)(WAl_Fa_Cli & Cdc_fin) <> dr_Old(WAl_Fa_Cli & Cdc_ini) Then
                                                    MsgBox("AVISO: El " & WAuxiliar & " no coincide. No se puede realizar el enlace parcial.", MsgBoxStyle.Critical)
                                                    If Mensaje Then
                                                        Rnormal()
                                                        Restaura_Controles(Boton, Texto_Ctrl)
                                                    End If
                                                    Exit Sub
                                                End If

                                            End If

                                            Factura = DsTyc.Tables(0).Rows(0)

                                            ' Sql_Sel_Dr returns the MAX as text. When the target
                                            ' has no lines, the result is treated as empty,
                                            ' numbering starts from 0, and the separator gets 10.
                                            WSql = Sql_Sel_Dr("SELECT MAX (LIN" & WDdcFin & ") FROM " & WDdcFin & " WHERE DOC" & WDdcFin & " = '" & Replace(Factura("DOC" & Cdc_fin) & "", "'", "''") & "' AND " & "TIP" & WDdcFin & " = '" & Replace(Factura("TIP" & Cdc_fin) & "", "'", "''") & "' AND " & "NUM" & WDdcFin & " = " & Factura("NUM" & Cdc_fin), "")

                                            If Not Nada(WSql, True) Then
                                                Referencia_Linea = Valor(WSql)
                                            Else
                                                Referencia_Linea = 0
                                            End If
                                        Else
                                            MsgBox("Documento destino no encontrado", MsgBoxStyle.Critical)
                                            If Mensaje Then
                                                Rnormal()
                                                Restaura_Controles(Boton, Texto_Ctrl)
                                            End If
                                            Exit Sub
                                        End If
                                    Else
                                        ' Otherwise a new header is built from a copy of the
                                        ' source header. The key, dates, state and other fields
                                        ' set below are rewritten, and every other field keeps
                                        ' what Copy_Row gave it.
                                        Factura = Copy_Row(dr_Old, Cdc_ini, Cdc_fin)

                                        ' Fuerza que se enlaze normal
                                        If Cadena(Factura("NRE" & Cdc_fin)) = "ABIERTO" Or Cadena(Factura("NRE" & Cdc_fin)) = "CERRADO" Or Cadena(Factura("NRE" & Cdc_fin)) = "ENVIADO" Then
                                            Factura("NRE" & Cdc_fin) = ""
                                        End If


                                        Factura("DOC" & Cdc_fin) = Doc_fin
                                        Factura("TIP" & Cdc_fin) = Tip_fin
                                        Factura("SER" & Cdc_fin) = WSer_fin

                                        ' A TIC target always uses series "T" and box 1, whatever
                                        ' series was chosen above.
                                        If Factura("DOC" & Cdc_fin) = "TIC" Then
                                            WSer_fin = "T"

                                            Factura("SER" & Cdc_fin) = WSer_fin
                                            Factura("CAJ" & Cdc_fin) = 1
                                        End If

                                        Factura("HOR" & Cdc_fin) = Hora()

                                        ' The unit counters for the PABTIPO "03" split restart
                                        ' with each new target. The split ratio therefore carries
                                        ' across all lines of one target but not from one target
                                        ' to the next.
                                        d_ini_fac = 0
                                        d_ini_far = 0


                                        ' A target whose PAB is 100 gets number 0, and no counter
                                        ' is drawn. For FAC, customers use the counter named
                                        ' "SERIE-FAC" & TIP & "-" & SER, so type "0" series "A"
                                        ' reads "SERIE-FAC0-A". Suppliers use the "SERIE-FAR"
                                        ' name, unless parameter CYG is "S". In that case
                                        ' Contador_Acu is called with 14 for type "1" and with 4
                                        ' otherwise.
                                        If VPor_Dcto_Pp <> 100 Then

                                            Do
                                                If Factura("DOC" & Cdc_fin) = "FAC" Then
                                                    If Eor_Fac = "E" Then
                                                        Sql_Qws = "SERIE-FAC" & Factura("TIP" & Cdc_fin) & "-" & Factura("SER" & Cdc_fin)

                                                        Contador = Contador_Acu(Mens, "", "G", 0, "", "", "", "", "", Sql_Qws, "")
                                                    Else
                                                        If Par("CYG") = "S" Then
                                                            If Factura("TIP" & Cdc_fin) = "1" Then
                                                                Contador = Contador_Acu(Mens, "", "G", 14, "", "", "", "", "", "", "")
                                                            Else
                                                                Contador = Contador_Acu(Mens, "", "G", 4, "", "", "", "", "", "", "")
                                                            End If
                                                        Else
                                                            Sql_Qws = "SERIE-FAR" & Factura("TIP" & Cdc_fin) & "-" & Factura("SER" & Cdc_fin)

                                                            Contador = Contador_Acu(Mens, "", "G", 0, "", "", "", "", "", Sql_Qws, "")
                                                        End If
                                                    End If

                                                    ' A FAC counter that returns 0 stops the link and
                                                    ' restores the controls. Targets finished in earlier
                                                    ' groups stay written, and this header has not been
                                                    ' inserted yet.
                                                    If Contador = 0 Then
                                                        If Mensaje Then
                                                            Rnormal()
                                                            Restaura_Controles(Boton, Texto_Ctrl)
                                                        End If
                                                        MsgBox("El contador " & Sql_Qws & " está a cero. Indique una numeración", MsgBoxStyle.OkOnly)
                                                        Exit Sub
                                                    End If

                                                ElseIf Factura("DOC" & Cdc_fin) = "TIC" Then

                                                    ' TIC numbers come from counter "SERIE-CDCTC-T" of
                                                    ' the current box, Glo_Caja.
                                                    Contador = Contador_Acu(Mens, "", "G", 2, "", "", "", "", "", "SERIE-CDCTC-T", Glo_Caja)

                                                Else
                                                    ' Other document types take the highest NUM with the
                                                    ' same DOC, TIP and SER, plus one. The loop below
                                                    ' draws again for as long as Existe_Cab_Tyc finds a
                                                    ' header that already has the drawn number.
                                                    Contador = Max_Campo(Cdc_fin, "NUM" & Cdc_fin, "DOC" & Cdc_fin & " = '" & Replace(Cadena(Factura("DOC" & Cdc_fin)), "'", "''") & "' AND TIP" & Cdc_fin & " = '" & Replace(Cadena(Factura("TIP" & Cdc_fin)), "'", "''") & "' AND SER" & Cdc_fin & " = '" & Replace(Cadena(Factura("SER" & Cdc_fin)), "'", "''") & "'", "")

                                                    Contador += 1
                                                End If


                                            Loop While Existe_Cab_Tyc(Doc_fin, Tip_fin, WSer_fin, Contador, Eor_Fac)

                                        Else
                                            Contador = 0
                                        End If
                                        Factura("NUM" & Cdc_fin) = Contador

                                        ' VD0 to VD2 record the source DOC, TIP and SER on the
                                        ' target, with VD3 set to 0. The target's VA0 to VA3 are
                                        ' blanked, because on a source these fields take the link
                                        ' written by the UPDATE at the end.
                                        Factura("VD0" & Cdc_fin) = dr_Old("DOC" & Cdc_ini)
                                        Factura("VD1" & Cdc_fin) = dr_Old("TIP" & Cdc_ini)
                                        Factura("VD2" & Cdc_fin) = dr_Old("SER" & Cdc_ini)

                                        Factura("VD3" & Cdc_fin) = 0

                                        ' Cont_Al counts the sources that go into this target. It
                                        ' restarts at 0 here and grows by one for each linked row,
                                        ' so it is at least 1 when pab_ant is worked out.
                                        Cont_Al = 0

                                        Factura("VA0" & Cdc_fin) = " "
                                        Factura("VA1" & Cdc_fin) = " "
                                        Factura("VA2" & Cdc_fin) = " "
                                        Factura("VA3" & Cdc_fin) = 0

                                        Factura("EMP" & Cdc_fin) = Glo_Usu


                                        If Not WRecoge_Descuentos Then
                                            Factura("DCO" & Cdc_fin) = 0
                                            Factura("DPP" & Cdc_fin) = 0
                                            Factura("DES" & Cdc_fin) = 0
                                        End If


                                        ' From type "0" to "1", IVA and REQ are cleared, except
                                        ' for NORRALIN. From "1" to "0", they are taken from the
                                        ' customer or supplier record that was read when the row
                                        ' was checked.
                                        If Tip_ini = "0" And Tip_fin = "1" Then
                                            If Not Empresa("NORRALIN") Then
                                                Factura("IVA" & Cdc_fin) = "N"
                                                Factura("REQ" & Cdc_fin) = "N"
                                            End If
                                        End If

                                        If Tip_ini = "1" And Tip_fin = "0" Then
                                            Factura("IVA" & Cdc_fin) = Ds_Cli.Tables(0).Rows(0)("IVA" & WAl_Fa_Cli)
                                            Factura("REQ" & Cdc_fin) = Ds_Cli.Tables(0).Rows(0)("REQ" & WAl_Fa_Cli)
                                        End If

                                        ' The target date becomes Fecha, except in the company
                                        ' case noted at the top. There, ALB to FAC customer
                                        ' invoices keep the date copied from the source header.
                                        If Not (Empresa("VELVIBEX") And Series_Desde_Presupuesto_FD And Doc_ini = "ALB" And Doc_fin = "FAC" And Eor_Fac = "E") Then
                                            ' CASO ESPECIAL: ALBARAN->FACTURA
                                            ' Si hay algún albarán en la operación de enlace puede ser que la fecha del 
                                            ' albarán debería ser anterior a la factura.
                                            Factura("FEC" & Cdc_fin) = Fecha
                                        End If


                                        ' An ALB target starts in state "Z" and any other target
                                        ' in state "P". Either way it differs from the "X" written
                                        ' to the linked source.
                                        If Factura("DOC" & Cdc_fin) = "ALB" Then
                                            Factura("EST" & Cdc_fin) = "Z"
                                        Else
                                            Factura("EST" & Cdc_fin) = "P"
                                        End If

                                        ' For customer ALB targets, FEE takes the target date
                                        ' unless parameter ENLDOCFEE is "N".
                                        If Eor_Fac = "E" And Doc_fin = "ALB" Then
                                            If Not (Eor_Fac = "E" And Par("ENLDOCFEE") = "N") Then
                                                Factura("FEE" & Cdc_fin) = Factura("FEC" & Cdc_fin)
                                            End If
                                        End If


                                        ' The value date is never left before the document date.
                                        ' With FEC on the 10th and FEV on the 5th, DateDiff gives
                                        ' 5, which is above 0, so FEV becomes the 10th. A FEV that
                                        ' is not a date is also replaced by FEC.
                                        If Not IsDate(Factura("FEV" & Cdc_fin)) Then
                                            Factura("FEV" & Cdc_fin) = Factura("FEC" & Cdc_fin)
                                        Else
                                            If DateDiff(DateInterval.Day, Factura("FEV" & Cdc_fin), Factura("FEC" & Cdc_fin)) > 0 Then
                                                Factura("FEV" & Cdc_fin) = Factura("FEC" & Cdc_fin)
                                            End If
                                        End If

                                        If WParcial_Enl_Lin Then
                                            If Existe_Texto("SREPARCIAL") Then
                                                Factura("SRE" & Cdc_fin) = Texto("SREPARCIAL").Text
                                            End If
                                            If Existe_Texto("NBUPARCIAL") Then
                                                Factura("NBU" & Cdc_fin) = Valor_00(Texto("NBUPARCIAL").Text)
                                            End If

                                        Else
                                            ' In interactive mode the form's fields override the
                                            ' copied values. SREENL is applied after SREDOCUM, so
                                            ' it wins when both exist. FECENL replaces the date,
                                            ' and FEV is checked again. ENVENL looks up the ENV
                                            ' record and copies its NOMENV into FME; without a
                                            ' match, FME keeps its copied value.
                                            If Not Automatico Then
                                                If Existe_Texto("SREDOCUM") Then
                                                    Factura("SRE" & Cdc_fin) = Texto("SREDOCUM").Text
                                                End If

                                                If Existe_Texto("SREENL") Then
                                                    Factura("SRE" & Cdc_fin) = Texto("SREENL").Text
                                                End If


                                                If Existe_Texto("NREENL") Then
                                                    Factura("NRE" & Cdc_fin) = Texto("NREENL").Text
                                                End If


                                                If Existe_Texto("FECENL") Then
                                                    Factura("FEC" & Cdc_fin) = Texto("FECENL").Text
                                                    If DateDiff(DateInterval.Day, Factura("FEV" & Cdc_fin), Factura("FEC" & Cdc_fin)) > 0 Then
                                                        Factura("FEV" & Cdc_fin) = Factura("FEC" & Cdc_fin)
                                                    End If
                                                End If


                                                If Existe_Texto("NBUENL") Then
                                                    Factura("NBU" & Cdc_fin) = Valor_00(Texto("NBUENL").Text)
                                                End If

                                                If Existe_Texto("ENVENL") Then

                                                    Factura("ENV" & Cdc_fin) = Texto("ENVENL").Text

                                                    DsTyc = Sel("SELECT * FROM ENV WHERE CODENV = " & "'" & Replace(Cadena(Factura("ENV" & Cdc_fin)), "'", "''") & "'", "", "", False, False, "", "", False)

                                                    If DsTyc.Tables(0).Rows.Count > 0 Then
                                                        Factura("FME" & Cdc_fin) = DsTyc.Tables(0).Rows(0)("NOMENV")
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' These are set only for a newly created target. A partial
                                        ' link into an existing one leaves Antiguo at 0, which is
                                        ' why the print checks at the end also accept
                                        ' WParcial_Enl_Lin.
                                        If Antiguo = 0 Then
                                            Antiguo = Factura("NUM" & Cdc_fin)
                                        End If

                                        Nuevo = Factura("NUM" & Cdc_fin)

                                        ' The header is inserted only for a new target, and the
                                        ' main FAC is left out when PAB is 100. For a FAC with
                                        ' PAB, the partner factun is a copy with TIP "1", IVA and
                                        ' REQ "N", NRE set to the main number, IMPOP 0 and FPA 1.
                                        ' It is numbered from "SERIE-FAC1-" or "SERIE-FAR1-" plus
                                        ' the series, until no type "1" header with that number
                                        ' exists.
                                        If Not ((WParcial_Enl_Lin Or Albaran_Parcial) And VWNum_Destino <> 0) Then
                                            If Not (Doc_fin = "FAC" And Valor(Factura("PAB" & Cdc_fin)) = 100) Then
                                                Inserta(Cdc_fin, Factura, Mens_Ins)
                                            End If
                                            If Doc_fin = "FAC" And Not Nada(Factura("PAB" & Cdc_fin), True) Then
                                                factun = Copy_Row(Factura, Cdc_fin, Cdc_fin)

                                                factun("TIP" & Cdc_fin) = "1"
                                                factun("IVA" & Cdc_fin) = "N"
                                                factun("REQ" & Cdc_fin) = "N"
                                                factun("NRE" & Cdc_fin) = Factura("NUM" & Cdc_fin)
                                                factun("IMPOP" & Cdc_fin) = 0

                                                Do
                                                    If Doc_fin = "FAC" Then
                                                        If Eor_Fac = "E" Then
                                                            Contador = Contador_Acu(Mens, "", "G", 0, "", "", "", "", "", "SERIE-FAC" & factun("TIP" & Cdc_fin) & "-" & factun("SER" & Cdc_fin), "")
                                                        Else
                                                            Contador = Contador_Acu(Mens, "", "G", 0, "", "", "", "", "", "SERIE-FAR" & factun("TIP" & Cdc_fin) & "-" & factun("SER" & Cdc_fin), "")

                                                        End If
                                                        ' When the partner's counter is 0, the main target
                                                        ' is finished with this source's number as pab_ant,
                                                        ' unless its PAB is 100. The method then leaves
                                                        ' without inserting the partner.
                                                        If Contador = 0 Then
                                                            If Valor(Factura("PAB" & Cdc_fin)) <> 100 Then
                                                                Factura = Fin_creacion_doc_Tyc(Eor_Fac, Sql_DirEnt, Factura("DOC" & Cdc_fin), Factura("TIP" & Cdc_fin), Factura("SER" & Cdc_fin), Factura("NUM" & Cdc_fin), dr_Old("NUM" & Cdc_ini), 0)
                                                            End If
                                                            If Mensaje Then
                                                                Rnormal()
                                                                Restaura_Controles(Boton, Texto_Ctrl)
                                                            End If
                                                            MsgBox("AVISO: El contador es 0. Indique el valor del contador", MsgBoxStyle.OkOnly)
                                                            Exit Sub
                                                        End If
                                                    Else
                                                        Contador = Max_Campo(Cdc_fin, "NUM" & Cdc_fin, "DOC" & Sql_DirEnt & " = '" & Replace(Cadena(factun("DOC" & Cdc_fin)), "'", "''") & "' AND TIP" & Sql_DirEnt & " = '" & Replace(Cadena(factun("TIP" & Cdc_fin)), "'", "''") & "' AND " & "SER" & Sql_DirEnt & " = '" & Replace(Cadena(factun("SER" & Cdc_fin)), "'", "''") & "'", "")

                                                        Contador += 1
                                                    End If


                                                Loop While Existe_Cab_Tyc(Doc_fin, "1", WSer_fin, Contador, Eor_Fac)

                                                factun("FPA" & Cdc_fin) = 1

                                                factun("NUM" & Cdc_fin) = Contador

                                                Inserta(Cdc_fin, factun, Mens_Ins)

                                                If Antigua_Abono = 0 Then
                                                    Antigua_Abono = factun("NUM" & Cdc_fin)
                                                End If
                                                Nueva_Abono = factun("NUM" & Cdc_fin)


                                            End If
                                        End If

                                        ' For a new target, line numbering restarts: the separator
                                        ' gets 10 and the copied lines get 20, 30 and so on.
                                        If Not ((WParcial_Enl_Lin Or Albaran_Parcial) And VWNum_Destino <> 0) Then
                                            Referencia_Linea = 0
                                        End If

                                    End If
                                End If


                                ' Sumap is set for every linked row, so the target stays open
                                ' until the next new target or the end of the loop finishes it.
                                Sumap = True


                                ' This key is written back to the source as its link. When the
                                ' main FAC is not inserted because PAB is 100, the partner's key
                                ' is used, so the source points to a document that exists. NUM is
                                ' padded to 7 digits, so 45 gives "0000045".
                                If Not (Doc_fin = "FAC" And Valor(Factura("PAB" & Cdc_fin)) = 100) Then
                                    WDocFin = Formato(Factura("DOC" & Cdc_fin), "", 3)
                                    WTipFin = Formato(Factura("TIP" & Cdc_fin), "", 1)
                                    WSerFin = Formato(Factura("SER" & Cdc_fin), "", 3)
                                    WNumFin = Formato(Factura("NUM" & Cdc_fin), "0000000", 0)

                                    WFormaPagos = Factura("FPA" & Cdc_fin)
                                    WFecIni = Factura("FEC" & Cdc_fin)
                                    WCliIni = Factura(WAl_Fa_Cli & Cdc_fin)
                                    WNReferenciaINI = Cadena(Factura("SRE" & Cdc_fin))
                                    WTipFacturacion = Valor(Factura("DIE" & Cdc_fin))
                                    WOpeForFacINI = Cadena(Factura("FME" & Cdc_fin))
                                    WBultos = Valor(Factura("NBU" & Cdc_fin))
                                    WAgentE = Valor(Factura("AGE" & Cdc_fin))
                                    NCabini = Factura("NUM" & Cdc_fin)

                                Else
                                    WDocFin = Formato(factun("DOC" & Cdc_fin), "", 3)
                                    WTipFin = Formato(factun("TIP" & Cdc_fin), "", 1)
                                    WSerFin = Formato(factun("SER" & Cdc_fin), "", 3)
                                    WNumFin = Formato(factun("NUM" & Cdc_fin), "0000000", 0)

                                    WFormaPagos = factun("FPA" & Cdc_fin)
                                    WFecIni = factun("FEC" & Cdc_fin)
                                    WCliIni = factun(WAl_Fa_Cli & Cdc_fin)
                                    WNReferenciaINI = Cadena(factun("SRE" & Cdc_fin))
                                    WTipFacturacion = Valor(factun("DIE" & Cdc_fin))
                                    WOpeForFacINI = Cadena(factun("FME" & Cdc_fin))
                                    WBultos = Valor(factun("NBU" & Cdc_fin))
                                    WAgentE = Valor(factun("AGE" & Cdc_fin))

                                    NCabini = factun("NUM" & Cdc_fin)

                                End If


                                ' While Mensaje is set, GENDOC1 and GENDOC2 show the source and
                                ' target numbers of the row being linked, and DoEvents lets the
                                ' form repaint during the loop.
                                If Mensaje Then
                                    Texto("GENDOC1").Text = Formato(Str(dr_Old("NUM" & Cdc_ini)), "0000000", 0)
                                    Texto("GENDOC2").Text = Formato(Str(Factura("NUM" & Cdc_fin)), "0000000", 0)
                                    Application.DoEvents()
                                End If


                                ' Only sources with SUMAP "S" add their IMPOP to the amount passed
                                ' on when the target is finished.
                                If Cadena(dr_Old("SUMAP" & Cdc_ini)) = "S" Then
                                    Sumap_Imp = Sumap_Imp + Valor_00(dr_Old("IMPOP" & Cdc_ini))
                                End If

                                Cont_Al = Cont_Al + 1

                                ' Text of the separator line: "****** N/", the 10-character label
                                ' for the source type, the number in 7 digits, two spaces, the
                                ' date, optional NR:/SR:, and " ******". For example, source 123
                                ' gives "0000123". The VELVIBEX variant uses a 4-character label
                                ' with no leading stars and adds the DIE description for
                                ' customers.
                                Registro = ""
                                If Empresa("VELVIBEX") Then
                                    Select Case Doc_ini
                                        Case "PRE"
                                            Registro = Registro & Formato(Par("TXTPRE" & WAl_Fa_Cli), "", 4)

                                        Case "PED"
                                            Registro = Registro & Formato(Par("TXTPED" & WAl_Fa_Cli), "", 4)
                                        Case "ALB"

                                            Registro = Registro & Formato(Par("TXTALB" & WAl_Fa_Cli), "", 4)

                                        Case "FAC"
                                            Registro = Registro & Formato(Par("TXTFAC" & WAl_Fa_Cli), "", 4)

                                        Case Else
                                            Select Case Mid(Doc_ini, 1, 2)
                                                Case "PR"
                                                    Registro = Registro & Formato(Par("TXTPRE" & WAl_Fa_Cli), "", 4)
                                                Case "PE"
                                                    Registro = Registro & Formato(Par("TXTPED" & WAl_Fa_Cli), "", 4)
                                                Case "AL"
                                                    Registro = Registro & Formato(Par("TXTALB" & WAl_Fa_Cli), "", 4)
                                                Case "FA"
                                                    Registro = Registro & Formato(Par("TXTFAC" & WAl_Fa_Cli), "", 4)

                                            End Select
                                    End Select

                                    Registro = Registro & Formato(Str(dr_Old("NUM" & Cdc_ini)), "0000000", 0)

                                    Registro = Registro & "  "

                                    Registro = Registro & Mk_Fec(dr_Old("FEC" & Cdc_ini))

                                    If Eor_Fac = "E" Then
                                        DsTyc = Sel("SELECT DESDIE FROM DIE WHERE CLIDIE = " & dr_Old(WAl_Fa_Cli & Cdc_ini) & " AND CODDIE = " & dr_Old("DIE" & Cdc_ini), "", "", False, False, "", "", False)

                                        If DsTyc.Tables(0).Rows.Count > 0 Then
                                            Registro = Registro & " " & Cadena(DsTyc.Tables(0).Rows(0)("DESDIE")) & " "
                                        End If
                                    End If
                                Else
                                    Registro = Registro & "****** N/"

                                    Select Case Doc_ini
                                        Case "PRE"
                                            Registro = Registro & Formato(Par("TXTPRE" & WAl_Fa_Cli), "", 10)

                                        Case "PED"
                                            Registro = Registro & Formato(Par("TXTPED" & WAl_Fa_Cli), "", 10)

                                        Case "ALB"

                                            Registro = Registro & Formato(Par("TXTALB" & WAl_Fa_Cli), "", 10)

                                        Case "FAC"

                                            Registro = Registro & Formato(Par("TXTFAC" & WAl_Fa_Cli), "", 10)

                                        Case Else

                                            Select Case Mid(Doc_ini, 1, 2)
                                                Case "PR"
                                                    Registro = Registro & Formato(Par("TXTPRE" & WAl_Fa_Cli), "", 10)
                                                Case "PE"
                                                    Registro = Registro & Formato(Par("TXTPED" & WAl_Fa_Cli), "", 10)
                                                Case "AL"
                                                    Registro = Registro & Formato(Par("TXTALB" & WAl_Fa_Cli), "", 10)
                                                Case "FA"
                                                    Registro = Registro & Formato(Par("TXTFAC" & WAl_Fa_Cli), "", 10)
                                            End Select

                                    End Select

                                    Registro = Registro & Formato(Str(dr_Old("NUM" & Cdc_ini)), "0000000", 0)

                                    Registro = Registro & "  "

                                    Registro = Registro & Mk_Fec(dr_Old("FEC" & Cdc_ini))

                                End If

                                ' " NR:" with the source's NRE is added unless ENL-SRETXT is "N",
                                ' and " SR:" with the source's SRE is added unless ENL-NRETXT is
                                ' "N". Both are trimmed of spaces.
                                If Par("ENL-SRETXT") <> "N" And Not Nada(dr_Old("NRE" & Cdc_ini), False) Then
                                    Registro = Registro & " NR:" & Trim(dr_Old("NRE" & Cdc_ini))
                                End If

                                If Par("ENL-NRETXT") <> "N" And Not Nada(dr_Old("SRE" & Cdc_ini), False) Then
                                    Registro = Registro & " SR:" & Trim(dr_Old("SRE" & Cdc_ini))
                                End If

                                Registro = Registro & " ******"

                                ' The separator text is cut to 65 characters, so long NR/SR values
                                ' can push out the closing stars.
                                Registro = Mid(Registro, 1, 65)

                                Valida = True

                                ' The separator line is written only when the main target exists,
                                ' that is, unless it is a FAC with PAB 100.
                                If Doc_fin = "FAC" And Valor(Factura("PAB" & Cdc_fin)) = 100 Then
                                    Valida = False
                                End If

                                If Valida Then
                                    ' The separator line has MOD "-", the next LIN step of 10, and
                                    ' the warehouse from parameter WAL. When ENL-TOTANT is "S", it
                                    ' also carries the source's BRU in PRE. Its VDL comes from
                                    ' Viene_De_Documento_Tyc with the source key and the party
                                    ' prefix.
                                    dr_Cab = New_row(WDdcFin)

                                    dr_Cab("DOC" & WDdcFin) = Factura("DOC" & Cdc_fin)
                                    dr_Cab("TIP" & WDdcFin) = Factura("TIP" & Cdc_fin)
                                    dr_Cab("SER" & WDdcFin) = Factura("SER" & Cdc_fin)
                                    dr_Cab("NUM" & WDdcFin) = Factura("NUM" & Cdc_fin)

                                    Referencia_Linea = Referencia_Linea + 10
                                    dr_Cab("LIN" & WDdcFin) = Referencia_Linea
                                    dr_Cab("MOD" & WDdcFin) = "-"
                                    dr_Cab("DES" & WDdcFin) = Mid(Registro, 1, 65)
                                    dr_Cab("ALM" & WDdcFin) = Par("WAL")

                                    ' Si proviene de presupuesto y en el parámetro lo tienen el siguiente campo
                                    If Par("ENL-TOTANT") = "S" Then
                                        dr_Cab("PRE" & WDdcFin) = dr_Old("BRU" & Cdc_ini)
                                    End If

                                    dr_Cab("VDL" & WDdcFin) = Viene_De_Documento_Tyc(dr_Old.Item("DOC" & Cdc_ini), dr_Old.Item("TIP" & Cdc_ini), dr_Old.Item("SER" & Cdc_ini), dr_Old.Item("NUM" & Cdc_ini), WAl_Fa_Cli)

                                    QuitarNulos(dr_Cab, True, False, "")
                                    Graba(WDdcFin, dr_Cab, "A", "", False, "", "", "", "", "")
                                End If


                                ' The source number is kept here for the UPDATE and for pab_ant,
                                ' because the row is deleted from DsIni before the UPDATE is
                                ' built.
                                d_NUM = dr_Old("NUM" & Cdc_ini)

                                Dr_Det_Mod_All = Get_Det_Mod_All_Tyc(Mens, dr_Old("DOC" & Cdc_ini), dr_Old("TIP" & Cdc_ini), dr_Old("SER" & Cdc_ini), dr_Old("NUM" & Cdc_ini), Eor_Fac, "DDCTC.*", False)

                                ' Each detail line of the source is examined in the order
                                ' Get_Det_Mod_All_Tyc returns it.
                                For Each Reg_Mod_Det In Dr_Det_Mod_All.Tables(0).Rows

                                    ' A line is not copied when its MOD is empty or its BLQ is
                                    ' "S". When ENL-LIN0 is "N", a line whose TOT counts as empty
                                    ' under Nada is also skipped.
                                    Enlazar = True

                                    If Nada(Reg_Mod_Det("MOD" & WDdcIni), False) Then
                                        Enlazar = False
                                    End If

                                    If Cadena(Reg_Mod_Det("BLQ" & WDdcIni)) = "S" Then
                                        Enlazar = False
                                    End If

                                    If Par("ENL-LIN0") = "N" Then
                                        If Nada(Reg_Mod_Det("TOT" & WDdcIni), True) Then
                                            Enlazar = False
                                        End If
                                    End If

                                    If Enlazar Then

                                        ' Ahora le pongo el reg_mod_Det

                                        DrTyc = Copy_Row(Reg_Mod_Det, WDdcIni, WDdcFin)

                                        ' The copied line keeps its source fields but gets its own
                                        ' VDL, the next LIN step and the target's DOC, TIP, SER
                                        ' and NUM.
                                        DrTyc("VDL" & WDdcFin) = Viene_De_Linea_TyC(Reg_Mod_Det, WAl_Fa_Cli)

                                        Referencia_Linea = Referencia_Linea + 10
                                        DrTyc("LIN" & WDdcFin) = Referencia_Linea

                                        DrTyc("DOC" & WDdcFin) = Factura("DOC" & Cdc_fin)
                                        DrTyc("TIP" & WDdcFin) = Factura("TIP" & Cdc_fin)
                                        DrTyc("SER" & WDdcFin) = Factura("SER" & Cdc_fin)
                                        DrTyc("NUM" & WDdcFin) = Factura("NUM" & Cdc_fin)

                                        ' The S quantities of the new line start at 0 for sizes 1
                                        ' to Max_Tallas. From a PED line only the pending quantity
                                        ' C minus S is copied: 5 ordered and 2 served give 3. From
                                        ' any other document type, C is copied as it is.
                                        For I = 1 To Max_Tallas
                                            DrTyc("S" & Format(I, "00") & WDdcFin) = 0
                                        Next

                                        For I = 1 To Max_Tallas
                                            If Reg_Mod_Det("DOC" & WDdcIni) = "PED" Then
                                                DrTyc("C" & Format(I, "00") & WDdcFin) = Reg_Mod_Det("C" & Format(I, "00") & WDdcIni) - Valor_00(Reg_Mod_Det("S" & Format(I, "00") & WDdcIni))
                                            Else
                                                DrTyc("C" & Format(I, "00") & WDdcFin) = Reg_Mod_Det("C" & Format(I, "00") & WDdcIni)
                                            End If

                                        Next


                                        ' TOT and CAN are worked out again from the new
                                        ' quantities, so a PED line's total reflects only the
                                        ' pending units.
                                        DrTyc("TOT" & WDdcFin) = Total_Linea_Tyc(DrTyc, WDdcFin)

                                        DrTyc("CAN" & WDdcFin) = Cantidad_Linea_Tyc(DrTyc, WDdcFin)


                                        ' Buscar su enlace

                                        DT_Lin_Ori_Old = DrTyc.Table.Clone


                                        dr_Lin_Ori = Convierte_Row_Table(Reg_Mod_Det)

                                        DT_Lin_Ori_New = Convierte_Row_Table(DrTyc)

                                        ' ALB to FAC lines skip this step. Otherwise, for
                                        ' customers, ActLin_Ddctc_Ddptc is called first with the
                                        ' source line and an empty clone, passing
                                        ' "NO-TOCAR-DORTC". That first call is left out when the
                                        ' source came from PRE and the line description contains
                                        ' "PRESUP". It is then called with the clone and the new
                                        ' line. For a non-partial PED link, the source table's
                                        ' quantities are first reduced to C minus S, matching the
                                        ' copied line.
                                        If Not (Reg_Mod_Det("DOC" & WDdcIni) = "ALB" And DrTyc("DOC" & WDdcFin) = "FAC") Then

                                            If Not WParcial_Enl_Lin And Doc_ini = "PED" Then
                                                For I = 1 To Max_Tallas
                                                    dr_Lin_Ori.Rows(0)("C" & Format(I, "00") & WDdcIni) = dr_Lin_Ori.Rows(0)("C" & Format(I, "00") & WDdcIni) - Valor_00(dr_Lin_Ori.Rows(0)("S" & Format(I, "00") & WDdcIni))
                                                Next
                                            End If


                                            If Eor_Fac = "E" Then
                                                If Not (Cadena(dr_Old("VD0" & Cdc_ini)) = "PRE" And InStr(Cadena(Reg_Mod_Det("DES" & WDdcIni)), "PRESUP") > 0) Then
                                                    ActLin_Ddctc_Ddptc(dr_Lin_Ori, DT_Lin_Ori_Old, Eor_Fac, "NO-TOCAR-DORTC")
                                                End If

                                                ActLin_Ddctc_Ddptc(DT_Lin_Ori_Old, DT_Lin_Ori_New, Eor_Fac, "")

                                            End If

                                        End If

                                        ' For a FAC with a PAB, DrTyc_Byf keeps the line's values
                                        ' before the split, copied column by column. DrTyc_pab is
                                        ' the partner's line, with TIP "1" and the number taken
                                        ' from factun.
                                        If Doc_fin = "FAC" And Not Nada(Factura("PAB" & Cdc_fin), True) Then

                                            DrTyc_Byf = New_row(WDdcFin)

                                            ' Actualicemos descuentos. 
                                            ' 1- Se mete una factura de abono con el descuento con signo -
                                            For I = 0 To DrTyc.Table.Columns.Count - 1
                                                DrTyc_Byf(I) = DrTyc(I)
                                            Next


                                            DrTyc_pab = Copy_Row(DrTyc, WDdcFin, WDdcFin)

                                            DrTyc_pab("TIP" & WDdcFin) = "1"
                                            DrTyc_pab("NUM" & WDdcFin) = factun("NUM" & Cdc_fin)

                                            ' No hago ninguna cuenta. Me fio de los enlaces de cantidades
                                            If Par("PABTIPO") = "03" Then
                                                For I = 1 To Max_Tallas
                                                    DrTyc("C" & Format(I, "00") & WDdcFin) = 0
                                                    DrTyc_pab("C" & Format(I, "00") & WDdcFin) = 0
                                                Next


                                                For I = 1 To Max_Tallas
                                                    For J = 1 To DrTyc_Byf("C" & Format(I, "00") & WDdcFin)
                                                        If d_ini_fac + d_ini_far = 0 Then
                                                            pab_Acu = 0
                                                        Else
                                                            pab_Acu = 100 * (d_ini_far / (d_ini_fac + d_ini_far))
                                                        End If

                                                        If pab_Acu > Factura("PAB" & Cdc_fin) Then
                                                            ' FACTURA
                                                            DrTyc("C" & Format(I, "00") & WDdcFin) = DrTyc("C" & Format(I, "00") & WDdcFin) + 1
                                                            d_ini_fac += 1
                                                        Else
                                                            ' FACTURA ABONO
                                                            DrTyc_pab("C" & Format(I, "00") & WDdcFin) = DrTyc_pab("C" & Format(I, "00") & WDdcFin) + 1
                                                            d_ini_far += 1

                                                        End If
                                                    Next
                                                Next
                                            Else

                                                ' Otherwise quantities stay in both lines and prices
                                                ' are split. With PAB 25 and PRE 80, the main line
                                                ' gets 80·0.75=60 and the partner gets 80·0.25=20,
                                                ' each size price P01 to Pnn in the same way. The
                                                ' partner's prices come from the snapshot because
                                                ' DrTyc has already been reduced at this point.
                                                DrTyc("PRE" & WDdcFin) = Valor_00(DrTyc("PRE" & WDdcFin) * (1 - (Factura("PAB" & Cdc_fin) / 100)))

                                                For I = 1 To Max_Tallas
                                                    DrTyc("P" & Format(I, "00") & WDdcFin) = Valor_00(DrTyc("P" & Format(I, "00") & WDdcFin) * (1 - (Factura("PAB" & Cdc_fin) / 100)))
                                                Next

                                            End If

                                            If Par("PABTIPO") <> "03" Then
                                                DrTyc_pab("PRE" & WDdcFin) = Valor_00(DrTyc_Byf("PRE" & WDdcFin) * (Factura("PAB" & Cdc_fin) / 100))

                                                For I = 1 To Max_Tallas
                                                    DrTyc_pab("P" & Format(I, "00") & WDdcFin) = Valor_00(DrTyc_Byf("P" & Format(I, "00") & WDdcFin) * (Factura("PAB" & Cdc_fin) / 100))
                                                Next
                                            End If

                                            DrTyc("TOT" & WDdcFin) = Total_Linea_Tyc(DrTyc, WDdcFin)
                                            DrTyc("CAN" & WDdcFin) = Cantidad_Linea_Tyc(DrTyc, WDdcFin)

                                            DrTyc_pab("TOT" & WDdcFin) = Total_Linea_Tyc(DrTyc_pab, WDdcFin)
                                            DrTyc_pab("CAN" & WDdcFin) = Cantidad_Linea_Tyc(DrTyc_pab, WDdcFin)
                                            ' A partner line whose total comes to 0, for example
                                            ' one that received no units in the "03" split, is not
                                            ' inserted.
                                            If DrTyc_pab("TOT" & WDdcFin) <> 0 Then

                                                Inserta(WDdcFin, DrTyc_pab, Mens_Ins)
                                            End If
                                        End If


                                        ' The main line is inserted unless the main FAC is left
                                        ' out because PAB is 100. The partner line above may still
                                        ' have been written in that case.
                                        If Not (Doc_fin = "FAC" And Valor(Factura("PAB" & Cdc_fin)) = 100) Then
                                            Inserta(WDdcFin, DrTyc, Mens_Ins)
                                        End If
                                    End If
                                Next

                                WNumeroCabeceras = "X"

                                WOpeForFacFIN = ""

                                ' The linked source gets state "X" and the target key in VA0 to
                                ' VA3. For sources that are not PR documents, an empty FEE also
                                ' takes the target date, unless it is a customer link with
                                ' ENLDOCFEE "N".
                                If Mid(Doc_ini, 1, 2) <> "PR" Then
                                    If Not (Eor_Fac = "E" And Par("ENLDOCFEE") = "N") Then
                                        If Nada(dr_Old("FEE" & Cdc_ini), False) Then
                                            WOpeForFacFIN = WOpeForFacFIN & ", FEE" & Cdc_ini & " = '" & Replace(Factura("FEC" & Cdc_fin) & "", "'", "''") & "'"
                                        End If
                                    End If
                                End If

                                ' DOC and SER are read before .Delete() because the current values
                                ' of a deleted DataRow can no longer be read. The Deleted state is
                                ' also what marks the row as done for later passes and for the
                                ' pending check at the end.
                                WDocIni = dr_Old("DOC" & Cdc_ini)
                                WSerIni = dr_Old("SER" & Cdc_ini)

                                .Delete()


                                ' If the form shows the source header fields, they are updated to
                                ' the same values that the UPDATE writes.
                                If Existe_Texto("EST" & Cdc_ini) Then
                                    Texto("EST" & Cdc_ini).Text = WNumeroCabeceras
                                    Texto("VA0" & Cdc_ini).Text = WDocFin
                                    Texto("VA1" & Cdc_ini).Text = WTipFin
                                    Texto("VA2" & Cdc_ini).Text = WSerFin
                                    Texto("VA3" & Cdc_ini).Text = NCabini
                                End If

                                ' The WHERE clause uses Tip_ini instead of the row's TIP. An
                                ' example of the result: UPDATE CDCTC SET ESTCDCTC = 'X' ,
                                ' VA0CDCTC = 'FAC' , ... WHERE DOCCDCTC = 'ALB' AND TIPCDCTC = '0'
                                ' AND SERCDCTC = 'A' AND NUMCDCTC = 345.
                                Registro = "UPDATE " & Cdc_ini & " SET EST" & Cdc_ini & " = '" & Replace(WNumeroCabeceras, "'", "''") & "' , VA0" & Cdc_ini & " = '" & Replace(WDocFin, "'", "''") & "' , VA1" & Cdc_ini & " = '" & Replace(WTipFin, "'", "''") & "' , VA2" & Cdc_ini & " = '" & Replace(WSerFin, "'", "''") & "' , VA3" & Cdc_ini & " = " & NCabini & WOpeForFacFIN & " WHERE DOC" & Cdc_ini & " = '" & Replace(WDocIni, "'", "''") & "' AND TIP" & Cdc_ini & " = '" & Replace(Tip_ini, "'", "''") & "' AND SER" & Cdc_ini & " = '" & Replace(WSerIni, "'", "''") & "' AND NUM" & Cdc_ini & " = " & d_NUM

                                Sql(Registro, "", False, True)
                            End If

                            If Not Validar_Linea Then
                                If Ds_Cli.Tables(0).Rows(0)("BLQ" & WAl_Fa_Cli) = "S" Then
                                    .Delete()
                                End If

                            End If

                        End With
                    End If

                Next

SaltaVuelta:

                ' The last open target is finished here, both after a full loop and after an early
                ' jump to SaltaVuelta. It follows the same rules for pab_ant and PAB 100 as the
                ' finishing step before a new target.
                If Sumap Then

                    If Cont_Al > 1 Then
                        pab_ant = -1
                    Else
                        pab_ant = d_NUM
                    End If
                    If Not (Doc_fin = "FAC" And Valor(Factura("PAB" & Cdc_fin)) = 100) Then

                        Factura = Fin_creacion_doc_Tyc(Eor_Fac, Sql_DirEnt, Factura.Table.Rows(0)("DOC" & Cdc_fin), Factura.Table.Rows(0)("TIP" & Cdc_fin), Factura.Table.Rows(0)("SER" & Cdc_fin), Factura.Table.Rows(0)("NUM" & Cdc_fin), pab_ant, Sumap_Imp)


                    End If
                    If Doc_fin = "FAC" And Not Nada(Factura("PAB" & Cdc_fin), True) Then

                        factun = Fin_creacion_doc_Tyc(Eor_Fac, Sql_DirEnt, factun.Table.Rows(0)("DOC" & Cdc_fin), factun.Table.Rows(0)("TIP" & Cdc_fin), factun.Table.Rows(0)("SER" & Cdc_fin), factun.Table.Rows(0)("NUM" & Cdc_fin), pab_ant, 0)

                    End If

                    Sumap = False

                    If Automatico Then GoTo 60500500


                End If

                ' A held-back row asks for another pass. The flag is cleared first so that the new
                ' pass can set it again when it holds rows back.
                If Otra_Pasada Then
                    Otra_Pasada = False
                    GoTo Vuelve
                End If


                ' The summary message reports the last target's DOC and NUM. It is not shown in
                ' automatic mode, when the form has OKENL, for partial links, or when printing was
                ' requested.
                If Not Automatico And Not Existe_Texto("OKENL") And Not WParcial_Enl_Lin And Not Imprimir_Enlace Then
                    If Antiguo <> 0 Then
                        MsgBox("Generado documento " & Factura("DOC" & Cdc_fin) & " - " & Factura("NUM" & Cdc_fin), MsgBoxStyle.Information)
                    Else
                        MsgBox("No ha generado ningún documento", MsgBoxStyle.Information)
                    End If
                End If

60500500:

                ' In automatic mode the data tab is filled from the last target's party name, key
                ' and total. Its value date is raised to the document date when it lies earlier,
                ' and focus goes to SRE.
                If Automatico And Antiguo <> 0 Then

                    Tab.SelectedIndex = 2

                    If Eor_Fac = "E" Then
                        Ds_Dat = Get_Cli(Mens, Factura(WAl_Fa_Cli & Cdc_fin), "*", False)
                    Else
                        Ds_Dat = Get_Pro(Mens, Factura(WAl_Fa_Cli & Cdc_fin), "*", False)
                    End If

                    Texto("DATOS").Text = Ds_Dat.Tables(0).Rows(0)("NOM" & WAl_Fa_Cli)

                    Texto("DOCDAT").Text = Factura("DOC" & Cdc_fin)
                    Texto("TIPDAT").Text = Factura("TIP" & Cdc_fin)
                    Texto("NUMDAT").Text = Factura("NUM" & Cdc_fin)
                    Texto("TOTDOC").Text = Mk_Edit("1", Factura("TOT" & Cdc_fin), True)
                    Texto("SRE").Text = ""
                    Texto("BULTOS").Text = "0"
                    Texto("ARTICULO").Text = ""
                    Texto("DESCRIP").Text = ""
                    Texto("FECHADOC").Text = Texto("FECHA").Text

                    If DateDiff(DateInterval.Day, Factura("FEV" & Cdc_fin), Factura("FEC" & Cdc_fin)) > 0 Then
                        Factura("FEV" & Cdc_fin) = Factura("FEC" & Cdc_fin)
                    End If


                    Texto("FECVALOR").Text = Factura("FEV" & Cdc_fin)

                    Texto("SRE").Focus()

                Else

                    ' Main targets print from Antiguo to Nuevo with Tip_fin, and type "1" partners
                    ' print from Antigua_Abono to Nueva_Abono. A partial link prints even with
                    ' both ranges at 0.
                    If Imprimir_Enlace And (Antiguo <> 0 Or WParcial_Enl_Lin) Then

                        Imprime_doc_Tyc(Cdc_fin, WSer_fin, Doc_fin, Antiguo, Nuevo, Tip_fin, Eor_Fac)
                    End If

                    If Imprimir_Enlace And (Antigua_Abono <> 0 Or WParcial_Enl_Lin) Then

                        Imprime_doc_Tyc(Cdc_fin, WSer_fin, Doc_fin, Antigua_Abono, Nueva_Abono, "1", Eor_Fac)

                    End If


                End If


                If Mensaje Then
                    Rnormal()
                    Restaura_Controles(Boton, Texto_Ctrl)
                End If

                ' If any source row is not Deleted, for example skipped rows, Queda_pend keeps the
                ' form on its current tab. The switch to tab 0 happens only when everything was
                ' linked in a non-partial, non-automatic run.
                Queda_pend = False

                For Each dr_Old In DsIni.Tables(0).Rows

                    If Not dr_Old.RowState = DataRowState.Deleted Then
                        Queda_pend = True
                    End If
                Next

                If Not WParcial_Enl_Lin And Not Queda_pend And Not Automatico Then
                    Tab.SelectedIndex = 0
                End If


            End If
        End If

    End Sub

    ''' <summary>Gives every button and text control back the Enabled state Enlace_Doc_Tyc saved
    ''' in Boton and Texto_Ctrl before it disabled them.</summary>
    Private Sub Restaura_Controles(ByVal Boton() As Boolean, ByVal Texto_Ctrl() As Boolean)
        ' The loops cover the same index range, 1 to UBound minus 1, that Enlace_Doc_Tyc used when
        ' it saved and disabled the controls. Index 0 and the last index are never touched.
        For I As Integer = 1 To UBound(MBot) - 1
            MBot(I).Enabled = Boton(I)
        Next
        For I As Integer = 1 To UBound(MTxt) - 1
            MTxt(I).Enabled = Texto_Ctrl(I)
        Next
    End Sub

End Class
