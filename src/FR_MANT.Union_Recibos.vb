' Joins two pending receipts by moving what is still pending on an origin receipt into a
' destination receipt, or by offsetting an advance ("ANT") against a receipt. Customer receivables
' are used when Eor_Fac is "E" and supplier payables otherwise. Union_Recibos first validates both
' receipts and their parent documents, then works out the amount to move. It updates and saves
' both receipt rows with Graba, posts a balancing pair of accounting lines when the two receipts
' use different accounts, and writes one movement row for each receipt. Column names are built at
' run time from a prefix plus the table code chosen at the start, so every later step depends on
' that first module selection; when not automatic, it ends by offering a notification letter and
' reselecting grid rows.
Imports System.Math
Imports System.Data.SqlTypes
Imports System.Management
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports WinSCP
Imports SigPlusNET
Imports Gma.QrCodeNet.Encoding
Imports Newtonsoft.Json

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Automatico suppresses the informational message boxes and the final confirmation, and for
    ''' advances lets Glo_Automatico skip the amount dialog. TipCas and AsiCas identify an
    ''' accounting entry header: when both are given it is reused, otherwise a new one is created
    ''' and its keys are returned through them, so a caller joining several receipts can pass them
    ''' back in to group all lines under one entry. WImporte, when nonzero, replaces the computed
    ''' amount; WFecha dates the movements and any new entry.
    ''' </summary>
    Private Sub Union_Recibos(Automatico As Boolean, ByRef TipCas As String, ByRef AsiCas As String, ByVal DocIni As String, ByVal TipIni As String, ByVal CdcIni As String, ByVal NrcIni As String, ByVal DocFin As String, ByVal TipFin As String, ByVal CdcFin As String, ByVal NrcFin As String, ByVal Eor_Fac As String, ByVal WImporte As Double, ByVal WFecha As String)
        'sE TRATA DE QUE EL IMPORTE PENDIENTE DE UN RECIBO ENTRE EN OTRO COMPENSANDO IMPORTES
        Dim Pendiente As Double, Pendiente2 As Double, Pendiente3 As Double, PendienteFinal As Double
        ' Pendiente and Pendiente2 hold the pending amounts of origin and destination, Pendiente3
        ' the amount actually moved, and PendienteFinal the destination's resulting pending shown
        ' in the confirmation.
        Dim RwApu As DataRow = Nothing
        Dim Imposte As Double
        Dim Aviso As String, RwNew As DataRow
        Dim Ds_Car As DataSet, Ds_Fpa As DataSet
        Dim i As Double = 0
        Dim Tn As Short, WAge As String, WCue As String, WTer As String

        Dim Error_ As Boolean = False, WCodigo As String

        ' An invalid or empty date falls back to today, so the movement rows and any new
        ' accounting entry always carry a date.
        If Not IsDate(WFecha) Then WFecha = Date.Today

        'SELECT_MODULE
        '------------
        If Eor_Fac = "E" Then
            ' Customer side: receipts live in CAR, movements in COB, the receipt code column is
            ' CDC and the third-party prefix is CLI, so for example "IMP" & WAge becomes IMPCAR
            ' and WTer & WCue becomes CLICOB.
            WAge = "CAR"
            WCue = "COB"
            WCodigo = "CDC"
            WTer = "CLI"
            Aviso = "Cobrado"
        Else
            ' Supplier side uses CPR, PAG, CDP and PRO in the same way; Aviso is the word written
            ' into the destination's notes before the paid amount.
            WAge = "CPR"
            WCue = "PAG"
            WCodigo = "CDP"
            WTer = "PRO"
            Aviso = "Pagado"
        End If

        '-----------------
        If DocIni = DocFin And CdcIni = CdcFin And NrcIni = NrcFin Then
            ' Origin and destination count as the same receipt when document, code and number all
            ' match; the type is not compared. Nothing is changed in that case.
            If Not Automatico Then
                'AVISO_0
                '-------
                MsgBox("AVISO: No puede unir. Son el mismo recibo")
            End If
            Exit Sub
        End If

        ' Set_Fic_Cab yields a suffix used to build header column names such as "FPA" & suffix and
        ' "EST" & suffix; an empty result skips the parent-document check for the origin.
        Dim WFicCab = Comun_Publico.Set_Fic_Cab(DocIni, Eor_Fac)
        If WFicCab <> "" Then
            Dim WDs_Cab As DataSet
            ' With Glo_Tallas the header is only loaded; the payment-form check that can refuse
            ' the join runs only in the non-Glo_Tallas path for documents other than COB.
            If Glo_Tallas Then
                WDs_Cab = Datos.Get_Cab_Tyc(Error_, DocIni, TipIni, "", CdcIni, Eor_Fac, "*", False)
            Else
                ' For a COB receipt the payment form is read from the receipt row itself (FPACAR)
                ' rather than from a document header, and no refusal follows from it.
                If DocIni = "COB" Then
                    Ds_Car = Datos.Get_Car(Error_, DocIni, TipIni, CdcIni, NrcIni, "*", False)
                    Dim WFpa = Ds_Car.Tables(0).Rows(0).Item("FPACAR")
                    Ds_Fpa = Datos.Get_Fpa(Error_, WFpa, "*", False)
                Else
                    WDs_Cab = Datos.Get_Cab(Error_, DocIni, TipIni, CdcIni, Eor_Fac, "*", False)
                    If Not Error_ Then
                        Ds_Fpa = Datos.Get_Fpa(Error_, WDs_Cab.Tables(0).Rows(0).Item("FPA" & WFicCab), "*", False)
                        ' VB's And binds tighter than Or, so this reads: (customer side with
                        ' VTOCLI neither "S" nor "V", or supplier side with VTOPRO neither "S" nor
                        ' "V") and the payment form has EFEFPA = "S". Example: Eor_Fac "E", VTOCLI
                        ' "N" and EFEFPA "S" passes; VTOCLI "S" does not.
                        If (Eor_Fac = "E" And Comun_Publico.Par("VTOCLI") <> "S" And Comun_Publico.Par("VTOCLI") <> "V" Or Eor_Fac = "R" And Comun_Publico.Par("VTOPRO") <> "S" And Comun_Publico.Par("VTOPRO") <> "V") And Ds_Fpa.Tables(0).Rows(0).Item("EFEFPA") = "S" Then
                            ' The join is refused only when the header state is not "X" and
                            ' neither company flag NORDEDEX nor RENRARIX is set; this message is
                            ' shown even in automatic mode.
                            If WDs_Cab.Tables(0).Rows(0).Item("EST" & WFicCab) <> "X" Then
                                If Not Empresa("NORDEDEX") And Not Empresa("RENRARIX") Then
                                    'AVISO_0
                                    '-------
                                    MsgBox("No puede unir el recibo " & DocIni & "-" & CdcIni & "-" & NrcIni & vbCr & "porque pertenece a un documento cuya forma de pago es efecto comercial y está pendiente de enlazar.")
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Dim Ds_Cob2 As DataSet

        ' Same parent-document check for the destination receipt under the same conditions; only
        ' the message text differs.
        Dim WFicCab1 = Comun_Publico.Set_Fic_Cab(DocFin, Eor_Fac)
        If WFicCab1 <> "" Then
            Dim WDs_Cab As DataSet
            If Glo_Tallas Then
                WDs_Cab = Datos.Get_Cab_Tyc(Error_, DocFin, TipFin, "", CdcFin, Eor_Fac, "*", False)
            Else
                If DocFin = "COB" Then
                    Ds_Cob2 = Datos.Get_Car(Error_, DocFin, TipFin, CdcFin, NrcFin, "*", False)
                    Dim WFpa = Ds_Cob2.Tables(0).Rows(0).Item("FPACAR")
                    Ds_Fpa = Datos.Get_Fpa(Error_, WFpa, "*", False)
                Else
                    WDs_Cab = Datos.Get_Cab(Error_, DocFin, TipFin, CdcFin, Eor_Fac, "*", False)
                    If Not Error_ Then
                        Ds_Fpa = Datos.Get_Fpa(Error_, WDs_Cab.Tables(0).Rows(0).Item("FPA" & WFicCab1), "*", False)
                        If (Eor_Fac = "E" And Comun_Publico.Par("VTOCLI") <> "S" And Comun_Publico.Par("VTOCLI") <> "V" Or Eor_Fac = "R" And Comun_Publico.Par("VTOPRO") <> "S" And Comun_Publico.Par("VTOPRO") <> "V") And Ds_Fpa.Tables(0).Rows(0).Item("EFEFPA") = "S" Then
                            If WDs_Cab.Tables(0).Rows(0).Item("EST" & WFicCab1) <> "X" Then
                                If Not Empresa("NORDEDEX") And Not Empresa("RENRARIX") Then
                                    'AVISO_0
                                    '-------
                                    MsgBox("No puede unir el recibo " & DocFin & "-" & CdcFin & "-" & NrcFin & vbCr & "porque pertenece a un documento pendiente de enlazar.")
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        'TRATAR_FACTURAS
        '---------------
        If Eor_Fac = "E" Then
            ' Both receipts are loaded again from CAR or CPR whatever was loaded above, and these
            ' are the rows edited and saved below.
            Ds_Car = Datos.Get_Car(Error_, DocIni, TipIni, CdcIni, NrcIni, "*", False)
        Else
            Ds_Car = Datos.Get_Cpr(Error_, DocIni, TipIni, CdcIni, NrcIni, "*", False)
        End If
        ' Error_ is shared by every data call and is set by this lookup; a missing origin or
        ' destination stops the join before anything is written.
        If Error_ Then
            If Not Automatico Then
                'AVISO_0
                '-------
                MsgBox("AVISO: Recibo origen no existe")
            End If
            Exit Sub
        End If

        '--------------
        If Eor_Fac = "E" Then
            Ds_Cob2 = Datos.Get_Car(Error_, DocFin, TipFin, CdcFin, NrcFin, "*", False)
        Else
            Ds_Cob2 = Datos.Get_Cpr(Error_, DocFin, TipFin, CdcFin, NrcFin, "*", False)
        End If
        If Error_ Then
            If Not Automatico Then
                'AVISO_0
                '-------
                MsgBox("AVISO: Recibo destino no existe")
            End If
            Exit Sub
        End If

        '------------------------
        If Eor_Fac = "E" Then
            ' Fal_Car and Fal_Cpr return a receipt row's pending amount; the origin's value drives
            ' the operation, while the destination's is used to cap advances and in the notes.
            Pendiente = Fal_Car(Ds_Car.Tables(0).Rows(0))
            Pendiente2 = Fal_Car(Ds_Cob2.Tables(0).Rows(0))
        Else
            Pendiente = Fal_Cpr(Ds_Car.Tables(0).Rows(0))
            Pendiente2 = Fal_Cpr(Ds_Cob2.Tables(0).Rows(0))
        End If
        ' An origin with nothing pending has nothing to move, so the join stops here.
        If Pendiente = 0 Then
            If Not Automatico Then
                'AVISO_0
                '-------
                MsgBox("No hay importe pendiente en el recibo inicial")
            End If
            Exit Sub
        End If

        '---------------
        Imposte = Pendiente
        ' This loop repeats only when an advance is offset against a non-advance and the user
        ' types an invalid amount; every other combination leaves at once with Imposte equal to
        ' the origin's pending amount.
        Do
            If DocIni = "ANT" And DocFin <> "ANT" Then
                '------------------------------------------------------------
                Imposte = Abs(Pendiente)
                ' For an advance the amount is made negative whatever the sign of Pendiente; for
                ' example Pendiente -300 gives Abs 300 and then Imposte -300. With Automatico and
                ' Glo_Automatico the full amount is taken without asking.
                If Automatico And Glo_Automatico Then
                    Imposte = -Imposte
                    Exit Do
                Else
                    If MsgBoxResult.No <> MsgBox("¿ Desea compensar el importe total de " & mk_edit("1", Imposte, False) & "e ?" & vbCrLf & " (Pinche en N si quiere variar el importe a compensar)", MsgBoxStyle.YesNo) Then
                        Imposte = -Imposte
                        Exit Do
                    Else
                        '------------------------------------------------------------
                        Dim WEntrada As String = InputBox("Indique importe a compensar:", "COMPENSAR ANTICIPO", Imposte)
                        If WEntrada = "" Then Exit Sub
                        If IsNumeric(WEntrada) Then Imposte = -CDbl(WEntrada) Else Imposte = 0
                        ' Accepted amounts lie between Pendiente and zero. Example with Pendiente
                        ' -300: entry 100 gives -100 and is accepted; entry 400 gives -400, below
                        ' -300, and is rejected; a non-numeric entry gives 0 and is rejected. Each
                        ' rejection shows a message and asks again.
                        If Imposte < 0 And Imposte >= Pendiente Then Exit Do
                        MsgBox("Importe incorrecto")
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        'TRATAR_SOLUCIONES
        '-----------------
        If Eor_Fac = "E" And Ds_Car.Tables(0).Rows(0).Item("AGE" & WAge) <> Ds_Cob2.Tables(0).Rows(0).Item("AGE" & WAge) Then
            ' A different agent only asks for confirmation, is checked on the customer side only,
            ' and this question is not gated by Automatico.
            If MsgBoxResult.No = MsgBox("AVISO : No coinciden los agentes de los recibos. ¿Desea unirlos de todos modos? ", MsgBoxStyle.YesNo) Then
                Exit Sub
            End If
        End If
        'AVISO_1
        '-------
        If Eor_Fac = "E" Then
            ' Different customers, or different suppliers, always block the join; this message is
            ' not gated by Automatico either.
            If Ds_Car.Tables(0).Rows(0).Item("CLI" & WAge) <> Ds_Cob2.Tables(0).Rows(0).Item("CLI" & WAge) Then
                'AVISO_0
                '-------
                MsgBox("AVISO : No coinciden los clientes de los recibos. No se permite la unión ")
                Exit Sub
            End If
        Else
            If Ds_Car.Tables(0).Rows(0).Item("PRO" & WAge) <> Ds_Cob2.Tables(0).Rows(0).Item("PRO" & WAge) Then
                'AVISO_0
                '-------
                MsgBox("AVISO : No coinciden los proveedores de los recibos. No se permite la unión ")
                Exit Sub
            End If
        End If

        'DAS_DES
        '-------
        If DocIni = "ANT" And Pendiente2 < -Imposte Then Imposte = -Pendiente2
        ' Just above, an advance is capped at what the destination still has pending: Imposte -300
        ' with Pendiente2 200 gives 200 < 300, so Imposte becomes -200. A nonzero WImporte then
        ' overrides the amount, so neither the dialog nor the cap limits it.
        If WImporte <> 0 Then
            Pendiente3 = WImporte
        Else
            Pendiente3 = Imposte
        End If
        ' In automatic mode a zero amount ends silently; in manual mode the user still sees the
        ' confirmation.
        If Pendiente3 = 0 And Automatico Then Exit Sub

        '---------
        PendienteFinal = Pendiente3 + Pendiente2

        'DOCUMENTO_ORIGEN
        '----------------
        If Not Automatico Then
            ' PendienteFinal is Pendiente3 plus Pendiente2. Example without an advance: origin
            ' pending 50 and destination pending 120 give 170; an advance capped at -200 against
            ' 200 gives 0.
            If MsgBoxResult.Yes <> MsgBox("Desea unir el recibo " & DocIni & "-" & CdcIni & "-" & NrcIni & " con importe pendiente de " & mk_edit("1", Imposte, True) & vbCr & "con el recibo            " & DocFin & "-" & CdcFin & "-" & NrcFin & " con importe pendiente de " & mk_edit("1", Pendiente2, True) & vbCr & vbCr & "quedando el resultado en " & DocFin & "-" & CdcFin & "-" & NrcFin & " con importe pendiente de " & mk_edit("1", PendienteFinal, True) & "", MsgBoxStyle.YesNo) Then Exit Sub
        End If
        ' Advance branch: the advance's IMP and the destination's PAG are both reduced by
        ' Pendiente3, so a negative Pendiente3 raises each by its absolute value.
        If DocIni = "ANT" Then
            'ANTICIPO
            RwApu = Ds_Car.Tables(0).Rows(0)
            ' Amounts and state are recalculated here only when SqlServer is false; with SqlServer
            ' this method leaves the amounts untouched and only changes links and notes before
            ' saving.
            If Not SqlServer Then
                RwApu("IMP" & WAge) = RwApu("IMP" & WAge) - Pendiente3
                If Eor_Fac = "E" Then
                    i = Fal_Car(Ds_Car.Tables(0).Rows(0))
                Else
                    i = Fal_Cpr(Ds_Car.Tables(0).Rows(0))
                End If
                ' A receipt left with no pending amount is marked with state "X" and MOD "S".
                If i = 0 Then
                    RwApu("EST" & WAge) = "X"
                    RwApu("MOD" & WAge) = "S"
                End If
            End If

            ' VA0 to VA3 store the destination receipt's key on the origin row, recording where
            ' its amount went.
            RwApu("VA0" & WAge) = DocFin : RwApu("VA1" & WAge) = TipFin : RwApu("VA2" & WAge) = CdcFin : RwApu("VA3" & WAge) = NrcFin
            Dim Wavi As String = RwApu("AVI" & WAge)
            ' Notes (AVI) form a CR-LF separated log; a separator is added only when text already
            ' exists, so the first entry has no leading blank line.
            If Not Nada(RwApu("AVI" & WAge), False) Then RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10)
            If DocIni = "ANT" Then
                ' Each note line records the other receipt's key, the amount moved, and that
                ' receipt's reference (SRE) and date (FEC).
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & "Compensado con " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Imposte, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
            Else
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & "Pasa al recibo " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Imposte, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
            End If
            '-------------------------------------------------------------
            Graba(WAge, Ds_Car.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
            ' Graba is called with "S" for these existing receipt rows and with "A" for the new
            ' movement rows further down.
            RwApu = Nothing

            'COBRA_SELECCIONADO
            '------------------
            RwApu = Ds_Cob2.Tables(0).Rows(0)
            ' The destination row gets the same recalculation, with its PAG reduced by Pendiente3.
            If Not SqlServer Then
                RwApu("PAG" & WAge) = RwApu("PAG" & WAge) - Pendiente3
                If Eor_Fac = "E" Then
                    i = Fal_Car(Ds_Cob2.Tables(0).Rows(0))
                Else
                    i = Fal_Cpr(Ds_Cob2.Tables(0).Rows(0))
                End If
                If i = 0 Then
                    RwApu("EST" & WAge) = "X"
                    RwApu("MOD" & WAge) = "S"
                End If
            End If
            If Not Nada(Wavi, False) And DocIni <> "ANT" Then
                If Not Nada(RwApu("AVI" & WAge), False) Then RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10)
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Wavi
            End If
            ' A destination with no notes yet is first given a "Recibo inicial" line describing
            ' its earlier state: when something was already paid (PAG not zero) it shows IMP, the
            ' paid amount and the pending one; otherwise only the pending amount.
            If Nada(RwApu("AVI" & WAge), False) Then
                If Ds_Cob2.Tables(0).Rows(0).Item("PAG" & WAge) <> 0 Then
                    RwApu("AVI" & WAge) = "Recibo inicial " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Valor_00(Ds_Cob2.Tables(0).Rows(0).Item("IMP" & WAge)), False) & "€) Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
                    RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10) & Aviso & " " & Valor_00(Ds_Cob2.Tables(0).Rows(0).Item("PAG" & WAge)) & " Pendiente " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Pendiente2, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
                Else
                    RwApu("AVI" & WAge) = "Recibo inicial " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Pendiente2, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
                End If
            End If
            If Not Nada(RwApu("AVI" & WAge), False) Then RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10)
            ' The destination then records the advance it absorbed, with the advance's reference
            ' and date.
            If DocIni = "ANT" Then
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & "Compensa anticipo " & DocIni & "-" & CdcIni & "-" & NrcIni & " (" & mk_edit("1", Imposte, False) & "" & "€)" & " Su/Ref: " & Ds_Car.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Car.Tables(0).Rows(0).Item("FEC" & WAge)
            Else
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & "Incluye el recibo " & DocIni & "-" & CdcIni & "-" & NrcIni & " (" & mk_edit("1", Imposte, False) & "" & "€)" & " Su/Ref: " & Ds_Car.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Car.Tables(0).Rows(0).Item("FEC" & WAge)
            End If
            '-------------------------------------------------------------
            Graba(WAge, Ds_Cob2.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
            RwApu = Nothing

        Else

            ' Normal branch: the origin's PAG and the destination's IMP both grow by Pendiente3,
            ' which moves the amount from one receipt to the other.
            RwApu = Ds_Car.Tables(0).Rows(0)
            If Not SqlServer Then
                RwApu("PAG" & WAge) = RwApu("PAG" & WAge) + Pendiente3
                If Eor_Fac = "E" Then
                    i = Fal_Car(Ds_Car.Tables(0).Rows(0))
                Else
                    i = Fal_Cpr(Ds_Car.Tables(0).Rows(0))
                End If
                If i = 0 Then
                    RwApu("EST" & WAge) = "X"
                    RwApu("MOD" & WAge) = "S"
                End If
            End If

            RwApu("VA0" & WAge) = DocFin : RwApu("VA1" & WAge) = TipFin : RwApu("VA2" & WAge) = CdcFin : RwApu("VA3" & WAge) = NrcFin
            ' The origin's earlier notes are kept so they can be appended to the destination's
            ' notes below, carrying the history along.
            Dim Wavi As String = RwApu("AVI" & WAge)
            Dim Wavi_comp = False 'para ver si no hay que poner el aviso "Incluye el recibo " (para los recibos añadidos a los que se les ha vuelto a unir)
            If Not Nada(RwApu("AVI" & WAge), False) Then
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10)
                ' The search runs before the "Pasa al recibo" line is added, so it only sees the
                ' origin's earlier notes.
                If InStr(RwApu("AVI" & WAge), "Incluye el recibo") > 0 Then Wavi_comp = True
            End If
            RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & "Pasa al recibo " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Imposte, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
            '-------------------------------------------------------------
            Graba(WAge, Ds_Car.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
            RwApu = Nothing

            RwApu = Ds_Cob2.Tables(0).Rows(0)
            If Not SqlServer Then
                RwApu("IMP" & WAge) = RwApu("IMP" & WAge) + Pendiente3
                If Eor_Fac = "E" Then
                    i = Fal_Car(Ds_Cob2.Tables(0).Rows(0))
                Else
                    i = Fal_Cpr(Ds_Cob2.Tables(0).Rows(0))
                End If
                If i = 0 Then
                    RwApu("EST" & WAge) = "X"
                    RwApu("MOD" & WAge) = "S"
                End If
            End If
            If Not Nada(Wavi, False) Then
                If Not Nada(RwApu("AVI" & WAge), False) Then RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10)
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Wavi
            End If
            ' The same "Recibo inicial" seeding as in the advance branch applies when the
            ' destination still has no notes.
            If Nada(RwApu("AVI" & WAge), False) Then
                If Ds_Cob2.Tables(0).Rows(0).Item("PAG" & WAge) <> 0 Then
                    RwApu("AVI" & WAge) = "Recibo inicial " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Valor_00(Ds_Cob2.Tables(0).Rows(0).Item("IMP" & WAge)), False) & "€) Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
                    RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10) & Aviso & " " & Valor_00(Ds_Cob2.Tables(0).Rows(0).Item("PAG" & WAge)) & " Pendiente " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Pendiente2, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
                Else
                    RwApu("AVI" & WAge) = "Recibo inicial " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Pendiente2, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
                End If
            End If
            If Not Nada(RwApu("AVI" & WAge), False) Then RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & Chr(13) & Chr(10)
            ' When Wavi_comp is set, the closing line names the destination receipt with its
            ' earlier pending Pendiente2; otherwise it names the origin with the amount moved.
            If Wavi_comp Then
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & "Incluye el recibo " & DocFin & "-" & CdcFin & "-" & NrcFin & " (" & mk_edit("1", Pendiente2, False) & "" & "€)" & " Su/Ref: " & Ds_Cob2.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Cob2.Tables(0).Rows(0).Item("FEC" & WAge)
            Else
                RwApu("AVI" & WAge) = RwApu("AVI" & WAge) & "Incluye el recibo " & DocIni & "-" & CdcIni & "-" & NrcIni & " (" & mk_edit("1", Imposte, False) & "" & "€)" & " Su/Ref: " & Ds_Car.Tables(0).Rows(0).Item("SRE" & WAge) & " Fecha " & Ds_Car.Tables(0).Rows(0).Item("FEC" & WAge)
            End If
            '-------------------------------------------------------------
            Graba(WAge, Ds_Cob2.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
            RwApu = Nothing
        End If

        ' A balancing accounting entry is posted only when the two receipts carry different
        ' accounts (CUE). With the same account, only the movement rows below are written, and
        ' TIPA/ASIA get whatever TipCas and AsiCas already held.
        If Ds_Car.Tables(0).Rows(0).Item("CUE" & WAge) <> Ds_Cob2.Tables(0).Rows(0).Item("CUE" & WAge) Then
            Dim RwCas As DataRow
            ' The caller's header is reused when both keys are given. Otherwise a new one is
            ' created with the current user, diary HIS when parameter ASI is "3" or APU otherwise,
            ' the origin's type and WFecha, and its keys are returned through the ByRef arguments.
            If Not Nada(TipCas, False) And Not Nada(AsiCas, False) Then
                RwCas = Datos.Get_Cas(Error_, TipCas, AsiCas, "*", False).Tables(0).Rows(0)
            Else
                RwCas = Datos.New_row("CAS")
                RwCas("USUCAS") = Glo_Usu
                If Par("ASI") = "3" Then
                    RwCas("DIACAS") = "HIS"
                Else
                    RwCas("DIACAS") = "APU"
                End If
                RwCas("TIPCAS") = TipIni
                RwCas("FECCAS") = WFecha
                Crea_Apunte(Error_, "C", RwCas, RwApu, "", True, False)
                TipCas = RwCas("TIPCAS") : AsiCas = RwCas("ASICAS")
            End If

            '------------------
            RwApu = Datos.New_row("DAS")
            ' Two lines with the same amount Pendiente3, concept 50 and justification UNION are
            ' added. On the customer side the origin account goes to H and the destination account
            ' to D, and for suppliers the sides are reversed, so the entry balances.
            RwApu("IMPDAS") = Pendiente3
            RwApu("CONDAS") = 50
            RwApu("JUSDAS") = "UNION"
            ' AMPDAS joins both receipt keys: the first letter of each document, the code with
            ' mask "0000000", a dash and the number with mask "00".
            RwApu("AMPDAS") = Mid(DocIni, 1, 1) & formato(CdcIni, "0000000", 0) & "-" & formato(NrcIni, "00", 0) & Mid(DocFin, 1, 1) & formato(CdcFin, "0000000", 0) & "-" & formato(NrcFin, "00", 0)
            If Eor_Fac = "E" Then RwApu("COADAS") = "H" Else RwApu("COADAS") = "D" 'Proveedores
            RwApu("CUEDAS") = Ds_Car.Tables(0).Rows(0).Item("CUE" & WAge)
            Crea_Apunte(Error_, "D", RwCas, RwApu, "", True, False)

            RwApu = Datos.New_row("DAS")
            RwApu("IMPDAS") = Pendiente3
            RwApu("CONDAS") = 50
            RwApu("JUSDAS") = "UNION"
            RwApu("AMPDAS") = Mid(DocIni, 1, 1) & formato(CdcIni, "0000000", 0) & "-" & formato(NrcIni, "00", 0) & Mid(DocFin, 1, 1) & formato(CdcFin, "0000000", 0) & "-" & formato(NrcFin, "00", 0)
            If Eor_Fac = "E" Then RwApu("COADAS") = "D" Else RwApu("COADAS") = "H" 'Proveedores
            RwApu("CUEDAS") = Ds_Cob2.Tables(0).Rows(0).Item("CUE" & WAge)
            Crea_Apunte(Error_, "D", RwCas, RwApu, "", True, False)
        End If

        'COB ORIGEN
        '----------
        RwNew = Datos.New_row(WCue)
        ' Two movement rows record the join with operation UN: the origin gets -Pendiente3 and the
        ' destination +Pendiente3, so they add up to zero. Example: Pendiente3 50 gives -50 on the
        ' origin and 50 on the destination.
        RwNew("DOC" & WCue) = DocIni
        RwNew("TIP" & WCue) = Ds_Car.Tables(0).Rows(0).Item("TIP" & WAge)
        RwNew(WCodigo & WCue) = CdcIni
        RwNew("NRC" & WCue) = NrcIni
        RwNew("FEC" & WCue) = WFecha
        RwNew("IMP" & WCue) = -Pendiente3
        RwNew("OPE" & WCue) = "UN"
        RwNew(WTer & WCue) = Ds_Car.Tables(0).Rows(0).Item(WTer & WAge)
        RwNew("AGE" & WCue) = Ds_Car.Tables(0).Rows(0).Item("AGE" & WAge)
        RwNew("OBS" & WCue) = DocIni & "-" & formato(CdcIni, "0000000", 0) & "-" & formato(NrcIni, "00", 0) & " y " & DocFin & "-" & formato(CdcFin, "0000000", 0) & "-" & formato(NrcFin, "00", 0)
        ' ESTC is filled only with SqlServer: "P" when parameter CONTACYP is "N", otherwise "X".
        If SqlServer Then
            If Par("CONTACYP") = "N" Then
                RwNew("ESTC" & WCue) = "P"
            Else
                RwNew("ESTC" & WCue) = "X"
            End If
        End If
        'AUDITORIA
        '---------
        If SqlServer Then RwNew("HOR" & WCue) = Valor_00(Dato_Especial("!HORA", "", "", True, "", "", "", "", 0))
        ' HOR is filled only with SqlServer, HOY always; both values come from Dato_Especial.
        RwNew("HOY" & WCue) = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
        ' TIPA and ASIA tie the movement to the accounting entry through the ByRef keys set above.
        RwNew("TIPA" & WCue) = TipCas
        RwNew("ASIA" & WCue) = Valor(AsiCas)
        '--------------------
        QuitarNulos(RwNew, True, False, "")
        ' ORD takes the first value from Base_Ord() to 999 for which Existe_Cob or Existe_Pag
        ' finds no movement with the same key; the row is then written with Graba "A" and the loop
        ' stops. If every ordinal up to 999 is taken, no row is written.
        For Tn = Base_Ord() To 999
            RwNew("ORD" & WCue) = Tn
            If Eor_Fac = "E" Then
                'COBRO
                If Not Existe_Cob(RwNew("DOC" & WCue), RwNew("TIP" & WCue), RwNew(WCodigo & WCue), RwNew("NRC" & WCue), RwNew("ORD" & WCue)) Then
                    Graba(WCue, RwNew, "A", "", False, "", "", "", "", "")
                    Exit For
                End If
            Else
                If Not Existe_Pag(RwNew("DOC" & WCue), RwNew("TIP" & WCue), RwNew(WCodigo & WCue), RwNew("NRC" & WCue), RwNew("ORD" & WCue)) Then
                    Graba(WCue, RwNew, "A", "", False, "", "", "", "", "")
                    Exit For
                End If
            End If
        Next Tn

        'COB DESTINO
        '-----------
        RwNew = Datos.New_row(WCue)
        ' The destination movement is built the same way, taking its type, third party and agent
        ' from the destination receipt.
        RwNew("DOC" & WCue) = DocFin
        RwNew("TIP" & WCue) = Ds_Cob2.Tables(0).Rows(0).Item("TIP" & WAge)
        RwNew(WCodigo & WCue) = CdcFin
        RwNew("NRC" & WCue) = NrcFin
        RwNew("FEC" & WCue) = WFecha
        RwNew("IMP" & WCue) = Pendiente3
        RwNew("OPE" & WCue) = "UN"
        RwNew(WTer & WCue) = Ds_Cob2.Tables(0).Rows(0).Item(WTer & WAge)
        RwNew("AGE" & WCue) = Ds_Cob2.Tables(0).Rows(0).Item("AGE" & WAge)
        RwNew("OBS" & WCue) = DocIni & "-" & formato(CdcIni, "0000000", 0) & "-" & formato(NrcIni, "00", 0) & " y " & DocFin & "-" & formato(CdcFin, "0000000", 0) & "-" & formato(NrcFin, "00", 0)
        If SqlServer Then
            If Par("CONTACYP") = "N" Then
                RwNew("ESTC" & WCue) = "P"
            Else
                RwNew("ESTC" & WCue) = "X"
            End If
        End If
        'AUDITORIA
        '---------
        If SqlServer Then RwNew("HOR" & WCue) = Valor_00(Dato_Especial("!HORA", "", "", True, "", "", "", "", 0))
        RwNew("HOY" & WCue) = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
        RwNew("TIPA" & WCue) = TipCas
        RwNew("ASIA" & WCue) = Valor(AsiCas)
        QuitarNulos(RwNew, True, False, "")
        For Tn = Base_Ord() To 999
            RwNew("ORD" & WCue) = Tn
            If Eor_Fac = "E" Then
                'COBRO
                If Not Existe_Cob(RwNew("DOC" & WCue), RwNew("TIP" & WCue), RwNew(WCodigo & WCue), RwNew("NRC" & WCue), RwNew("ORD" & WCue)) Then
                    Graba(WCue, RwNew, "A", "", False, "", "", "", "", "")
                    Exit For
                End If
            Else
                If Not Existe_Pag(RwNew("DOC" & WCue), RwNew("TIP" & WCue), RwNew(WCodigo & WCue), RwNew("NRC" & WCue), RwNew("ORD" & WCue)) Then
                    Graba(WCue, RwNew, "A", "", False, "", "", "", "", "")
                    Exit For
                End If
            End If
        Next Tn

        '-----
        If Not Automatico Then
            ' After a manual join, a letter may be printed, the search is re-run and both grids
            ' are repositioned.
            If Eor_Fac = "E" Then
                If Par("IMPUNICAR") = "S" Then
                    ' The customer letter is offered only when parameter IMPUNICAR is "S", and the
                    ' report selection is filtered on the destination receipt's document, code and
                    ' number.
                    If MsgBoxResult.Yes = MsgBox("Desea imprimir una carta de notificación al cliente", MsgBoxStyle.YesNo) Then
                        'COBRO
                        Imprime("CAR_055*.RPT", Quita_and(Construct(DocFin, "{CAR.DOCCAR}", "A", True) & _
                                                          Construct(CdcFin, "{CAR.CDCCAR}", "N", True) & _
                                                          Construct(NrcFin, "{CAR.NRCCAR}", "N", True)), Quita_and(Construct(DocFin, "{CAR.DOCCAR}", "A", True) & _
                                                          Construct(CdcFin, "{CAR.CDCCAR}", "N", True) & _
                                                          Construct(NrcFin, "{CAR.NRCCAR}", "N", True)), "", "", "", TextoText("COPIAS"), False, "", "", "", False, -1)
                    End If
                End If
                ' Procesa_Funcion("(BOT-BUSCAR)") runs before the loops below, which read the grid
                ' data sets through GridDs and Gi.
                Procesa_Funcion("(BOT-BUSCAR)")
                ' In the origin grid, the first row whose key differs from the destination receipt
                ' is selected.
                For Tn = 0 To GridDs(Gi("CARINI")).Tables(0).Rows.Count - 1
                    If Not (GridDs(Gi("CARINI")).Tables(0).Rows(Tn).Item("DOCCAR") = DocFin And _
                    GridDs(Gi("CARINI")).Tables(0).Rows(Tn).Item("TIPCAR") = TipFin And _
                    GridDs(Gi("CARINI")).Tables(0).Rows(Tn).Item("CDCCAR") = CdcFin And _
                    GridDs(Gi("CARINI")).Tables(0).Rows(Tn).Item("NRCCAR") = NrcFin) Then
                        Grid(Gi("CARINI")).CurrentRowIndex = Tn : Grid(Gi("CARINI")).Select(Tn)
                        Exit For
                    End If
                Next Tn
                Dim Encontrado As Boolean = False
                ' In the destination grid, the joined receipt is selected when present; otherwise
                ' the first row is selected if the grid has any rows.
                For Tn = 0 To GridDs(Gi("CARFIN")).Tables(0).Rows.Count - 1
                    If GridDs(Gi("CARFIN")).Tables(0).Rows(Tn).Item("DOCCAR") = DocFin And _
                    GridDs(Gi("CARFIN")).Tables(0).Rows(Tn).Item("TIPCAR") = TipFin And _
                    GridDs(Gi("CARFIN")).Tables(0).Rows(Tn).Item("CDCCAR") = CdcFin And _
                    GridDs(Gi("CARFIN")).Tables(0).Rows(Tn).Item("NRCCAR") = NrcFin Then
                        Encontrado = True
                        Grid(Gi("CARFIN")).CurrentRowIndex = Tn : Grid(Gi("CARFIN")).Select(Tn)
                        Exit For
                    End If
                Next Tn
                If Not Encontrado And GridDs(Gi("CARFIN")).Tables(0).Rows.Count > 0 Then
                    Grid(Gi("CARFIN")).CurrentRowIndex = 0 : Grid(Gi("CARFIN")).Select(0)
                    Exit Sub
                End If
            Else
                ' On the supplier side the letter is always offered, with no parameter check, and
                ' is filtered on the destination receipt's key.
                If MsgBoxResult.Yes = MsgBox("Desea imprimir una carta de notificación al proveedor", MsgBoxStyle.YesNo) Then
                    Imprime("CPR_055*.RPT", Quita_and(Construct(DocFin, "{CPR.DOCCPR}", "A", True) & _
                                                      Construct(CdcFin, "{CPR.CDPCPR}", "N", True) & _
                                                      Construct(NrcFin, "{CPR.NRCCPR}", "N", True)), Quita_and(Construct(DocFin, "{CPR.DOCCPR}", "A", True) & _
                                                      Construct(CdcFin, "{CPR.CDPCPR}", "N", True) & _
                                                      Construct(NrcFin, "{CPR.NRCCPR}", "N", True)), "", "", "", TextoText("COPIAS"), False, "", "", "", False, -1)
                End If
                Procesa_Funcion("(BOT-BUSCAR)")
                ' The supplier grids are repositioned with the same rules, using the CPR columns
                ' and CDPCPR for the code.
                For Tn = 0 To GridDs(Gi("CPRINI")).Tables(0).Rows.Count - 1
                    If Not (GridDs(Gi("CPRINI")).Tables(0).Rows(Tn).Item("DOCCPR") = DocFin And _
                    GridDs(Gi("CPRINI")).Tables(0).Rows(Tn).Item("TIPCPR") = TipFin And _
                    GridDs(Gi("CPRINI")).Tables(0).Rows(Tn).Item("CDPCPR") = CdcFin And _
                    GridDs(Gi("CPRINI")).Tables(0).Rows(Tn).Item("NRCCPR") = NrcFin) Then
                        Grid(Gi("CPRINI")).CurrentRowIndex = Tn : Grid(Gi("CPRINI")).Select(Tn)
                        Exit For
                    End If
                Next Tn
                Dim Encontrado As Boolean = False
                For Tn = 0 To GridDs(Gi("CPRFIN")).Tables(0).Rows.Count - 1
                    If GridDs(Gi("CPRFIN")).Tables(0).Rows(Tn).Item("DOCCPR") = DocFin And _
                    GridDs(Gi("CPRFIN")).Tables(0).Rows(Tn).Item("TIPCPR") = TipFin And _
                    GridDs(Gi("CPRFIN")).Tables(0).Rows(Tn).Item("CDPCPR") = CdcFin And _
                    GridDs(Gi("CPRFIN")).Tables(0).Rows(Tn).Item("NRCCPR") = NrcFin Then
                        Encontrado = True
                        Grid(Gi("CPRFIN")).CurrentRowIndex = Tn : Grid(Gi("CPRFIN")).Select(Tn)
                        Exit For
                    End If
                Next Tn
                If Not Encontrado And GridDs(Gi("CPRFIN")).Tables(0).Rows.Count > 0 Then
                    Grid(Gi("CPRFIN")).CurrentRowIndex = 0 : Grid(Gi("CPRFIN")).Select(0)
                End If
            End If
        End If
    End Sub

End Class
