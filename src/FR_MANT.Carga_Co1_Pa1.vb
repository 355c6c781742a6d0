Imports System.Data.SqlClient
Imports Meltavia.Datos
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills this user's staging table (CO1 for collections, PA1 for payments) from pending CAR or
    ''' CPR documents, or, with Busqueda_Especial "COBP", from pending COB rows. Eor "D" acts as "E"
    ''' with concept 92 and AUT "D". Any Eor other than "E" or "D", including "R", takes the
    ''' payments branch. Column names are built from a prefix and a table name, so "DOC" &amp; "CAR"
    ''' gives DOCCAR.
    ''' </summary>
    Private Sub Carga_Co1_Pa1(ByVal Eor As String, ByVal Condiciones As String, ByVal Busqueda_Especial As String, ByVal Supervisadas As String, ByVal RutDie As String, ByVal FEnv As String)
        Dim Ant As Boolean = False
        Dim Pag As Boolean
        Rarena()
        Dim Est1 As Boolean = False
        ' Eor is turned into "E" here, so Est1 is the only record of "D". It later sets Con1 to 92
        ' and AUT to "D".
        If Eor = "D" Then
            Eor = "E"
            Est1 = True
        End If
        Dim Tabla, Tabref, Ref, Cli, Fic As String
        Dim Con1 As Short
        Dim Lit As String
        If Eor = "E" Then
            'cobros
            Tabla = "CO1" : Tabref = "CAR" : Ref = "CDC" : Cli = "CLI" : Fic = "CFC"
            Con1 = 7
            Lit = "cobro"
            If Est1 Then Con1 = 92
        Else
            'pagos
            Tabla = "PA1" : Tabref = "CPR" : Ref = "CDP" : Cli = "PRO" : Fic = "CFP"
            Con1 = 6
            Lit = "pago"
            ' With SOLOCONT "S", payments whose CFP row has ESTCFP "P" are skipped when rows are
            ' inserted.
            If TextoText("SOLOCONT") = "S" Then Ant = True
        End If
        ' This special search keeps only payables linked to a receivable: the first seven
        ' characters of NRECFP must be numeric and equal a CFC number whose CAR is in state X
        ' while the CPR is not.
        If Eor = "R" AndAlso Busqueda_Especial = "1" Then
            Condiciones &= " AND CDPCPR IN ( SELECT CDPCPR FROM CPR, CFP, CFC, CAR WHERE ISNUMERIC(SUBSTRING(NRECFP,1,7)) = 1 AND CAST(SUBSTRING(NRECFP,1,7) AS INTEGER) = NUMCFC " _
                & " AND DOCCPR = DOCCFP AND TIPCPR = TIPCFP AND CDPCPR = NUMCFP AND DOCCAR = DOCCFC AND TIPCAR = TIPCFC AND CDCCAR = NUMCFC" _
                & " AND  ESTCAR = 'X' AND ESTCPR <> 'X' )"
        End If
        If Not Nada(TextoText("VIS"), False) Then
            ' Quotes in VIS are doubled so the text stays inside the LIKE literal.
            Condiciones &= " AND CLICAR IN (SELECT CODCLI FROM CLI WHERE VISCLI LIKE '%" & Replace(TextoText("VIS"), "'", "''") & "%')"
        End If
        ' Clears only this user's incomplete rows: state "P", empty or null BDE, or zero or null
        ' IMP. Any other row of the user is kept, and pass 2 relies on it.
        Dim Cad1 As String = "DELETE FROM " & Tabla & " WHERE USU" & Tabla & " = '" & Comun_Publico.Glo_Usu & "' AND ( (ESTC" & Tabla & " = 'P'" & " OR BDE" & Tabla & " = '' OR (BDE" & Tabla & " IS NULL)" & " OR IMP" & Tabla & " = 0 OR (IMP" & Tabla & " IS NULL)))"
        Datos.Sql(Cad1, "", False, True)
        ' COBP jumps past the document query. The delete above has already run, and any VIS or
        ' special filter added above is still in Condiciones.
        If Busqueda_Especial = "COBP" Then GoTo Siguiente
        Dim Noauto As String ' altres pagaments no automàtics
        ' Removes the full BDE range clause only on an exact text match, including the lower-case
        ' "and" and the doubled quotes. Any other spelling stays in the filter.
        Condiciones = Replace(Condiciones, "and (BDECAR >= "" "" and BDECAR <= ""ZZZZZZZZ"")", "")
        Condiciones = Replace(Condiciones, "and (BDECPR >= "" "" and BDECPR <= ""ZZZZZZZZ"")", "")
        Noauto = ""
        Dim Cad As String = "((" & Condiciones & "))" & Noauto
        Dim Suso1 As String = "", Suso2 As String = ""
        ' On SqlServer, CAM comes from the invoice table through a join on document, type and
        ' number. Otherwise a constant 0 AS CAM is selected, so the copy of CAM below always finds
        ' the column.
        If SqlServer Then
            Suso1 = ",CAM" & Fic
            Suso2 = " LEFT OUTER JOIN " & Fic & " ON DOC" & Tabref & " = DOC" & Fic & " AND TIP" & Tabref & " = TIP" & Fic & " AND " & Ref & Tabref & " = NUM" & Fic & " "
            ' For payments, Supervisadas "S" or "N" makes the join inner, so payables without a
            ' CFP row drop out. "S" requires SUSONCFP = 'S', and "N" requires it to be empty or
            ' null.
            If Fic = "CFP" And (Supervisadas = "S" Or Supervisadas = "N") Then
                Suso2 = Replace(Suso2, "LEFT OUTER JOIN CFP", "INNER JOIN CFP")
                If Supervisadas = "S" Then
                    Cad = "ISNULL(SUSONCFP,'') = '" & Supervisadas & "' AND " & Cad
                Else
                    Cad = "ISNULL(SUSONCFP,'') = '' AND " & Cad
                End If
            End If
        Else
            Suso1 = ",0 AS CAM" & Fic
            Suso2 = ""
        End If
        ' ANT documents are left out of the first pass unless the conditions name "ANT" in double
        ' quotes. Pass 2 loads them separately.
        If InStr(Cad, """ANT""") = 0 Then Cad = "DOC" & Tabref & " <> 'ANT' AND " & Cad
        Dim Cad2 As String = "SELECT DOC" & Tabref & ",TIP" & Tabref & "," & Ref & Tabref & "," & Cli & Tabref & ",NRC" & Tabref & ",BDE" & Tabref & ",EST" & Tabref & ",FPA" & Tabref & ",AVI" & Tabref & ",SRE" & Tabref & ",FEV" & Tabref & ",IMP" & Tabref & ",PAG" & Tabref & ",SGA" & Tabref & ",GAS" & Tabref & Suso1 & " FROM " & Tabref & Suso2 & " WHERE " & Cad
        Dim Dat As DataSet = Datos.Sel(Cad2, "", "", False, False, "", "", False)

        ' Over 100 rows asks first, with No as the default button. Any answer but Yes goes to
        ' Salir2, so nothing is inserted but Rnormal still runs.
        If Dat.Tables(0).Rows.Count > 100 AndAlso
                MsgBoxResult.Yes <> MsgBox("Ha seleccionado cargar un gran número de documentos pendientes de " & Lit & vbCrLf & " ¿Desea continuar? " & vbCrLf & "   (Pinche en N para introducir filtros y reducir la búsqueda)",
                                            MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "MUCHOS REGISTROS") Then GoTo Salir2
        Dim Vez As Short
        ' Pass 1 inserts the rows of the main query. Pass 2 replaces Dat with open ANT documents
        ' (state below X, PAG > 0) of clients or suppliers already in this user's staging table,
        ' including the ones just added in pass 1.
        For Vez = 1 To 2 ' dos pasadas (la segunda para anticipos)
            If Vez = 2 Then
                Dim Anti As String = ""
                ' And binds tighter than Or. Pass 2 is emptied by 1=0 when Cad mentions ANT
                ' together with a document-number column, or for company ASOVEX.
                If InStr(Cad, "ANT") > 0 And (InStr(Cad, "CDCCAR") > 0 Or InStr(Cad, "CDPCPR") > 0) Or Empresa("ASOVEX") Then
                    Anti = " 1=0 AND "
                End If
                Dim Cad2b As String = "SELECT DOC" & Tabref & ",TIP" & Tabref & "," & Ref & Tabref & "," & Cli & Tabref & ",NRC" & Tabref & ",BDE" & Tabref & ",EST" & Tabref & ",FPA" & Tabref & ",AVI" & Tabref & ",SRE" & Tabref & ",FEV" & Tabref & ",IMP" & Tabref & ",PAG" & Tabref & ",SGA" & Tabref & ",GAS" & Tabref & Suso1 & " FROM " & Tabref & Suso2 & " WHERE " & Anti &
                  " ( DOC" & Tabref & " = 'ANT' AND EST" & Tabref & " < 'X' AND PAG" & Tabref & " > 0) " & " AND " & Cli & Tabref & " IN ( SELECT DISTINCT " & Cli & Tabla & " FROM " & Tabla & " WHERE USU" & Tabla & " = '" & Comun_Publico.Glo_Usu & "') "
                Dat = Datos.Sel(Cad2b, "", "", False, False, "", "", False)
            End If
            For Each Row1 As DataRow In Dat.Tables(0).Rows
                Dim Row2 As DataRow = Datos.New_row(Tabla)
                Row2("USU" & Tabla) = Comun_Publico.Glo_Usu
                ' The next COD is read for each row, so each row must be saved before the next
                ' read. Rows skipped before Graba do not use up a number.
                Row2("COD" & Tabla) = 1 + Datos.Max_Campo(Tabla, "COD" & Tabla, "", "")
                Row2("DOC" & Tabla) = Row1("DOC" & Tabref)
                Row2("TIP" & Tabla) = Row1("TIP" & Tabref)
                Row2(Ref & Tabla) = Row1(Ref & Tabref)
                ' With FEnv, AL documents need a CAC row and FA documents a CFC row with that
                ' ENVCAC/ENVCFC. Other prefixes pass. Continue For skips the row before anything
                ' is written.
                If Eor = "E" And FEnv <> "" Then
                    If Mid(Row2("DOC" & Tabla), 1, 2) = "AL" Then
                        If 0 = Datos.Sel("SELECT COUNT(*) FROM CAC WHERE DOCCAC = '" & Row2("DOC" & Tabla) & "' AND TIPCAC = '" & Row2("TIP" & Tabla) & "' AND NUMCAC = " & Row2(Ref & Tabla) & " AND ENVCAC = '" & Replace(FEnv, "'", "''") & "'", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) Then Continue For
                    End If
                    If Mid(Row2("DOC" & Tabla), 1, 2) = "FA" Then
                        If 0 = Datos.Sel("SELECT COUNT(*) FROM CFC WHERE DOCCFC = '" & Row2("DOC" & Tabla) & "' AND TIPCFC = '" & Row2("TIP" & Tabla) & "' AND NUMCFC = " & Row2(Ref & Tabla) & " AND ENVCFC = '" & Replace(FEnv, "'", "''") & "'", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) Then Continue For
                    End If
                End If
                ' With RutDie, AL and FA documents must reach a DIE row of that route through
                ' client and DIE code. Other prefixes pass.
                If Eor = "E" And RutDie <> "" Then
                    If Mid(Row2("DOC" & Tabla), 1, 2) = "AL" Then
                        If 0 = Datos.Sel("SELECT COUNT(*) FROM CAC INNER JOIN DIE ON CLICAC = CLIDIE AND DIECAC = CODDIE WHERE RUTDIE = '" & Replace(RutDie, "'", "''") & "' AND DOCCAC = '" & Row2("DOC" & Tabla) & "' AND TIPCAC = '" & Row2("TIP" & Tabla) & "' AND NUMCAC = " & Row2(Ref & Tabla), "", "", False, False, "", "", False).Tables(0).Rows(0)(0) Then Continue For
                    End If
                    If Mid(Row2("DOC" & Tabla), 1, 2) = "FA" Then
                        If 0 = Datos.Sel("SELECT COUNT(*) FROM CFC INNER JOIN DIE ON CLICFC = CLIDIE AND DIECFC = CODDIE WHERE RUTDIE = '" & Replace(RutDie, "'", "''") & "' AND DOCCFC = '" & Row2("DOC" & Tabla) & "' AND TIPCFC = '" & Row2("TIP" & Tabla) & "' AND NUMCFC = " & Row2(Ref & Tabla), "", "", False, False, "", "", False).Tables(0).Rows(0)(0) Then Continue For
                    End If
                End If
                Row2("NRC" & Tabla) = Row1("NRC" & Tabref)
                Row2("BDE" & Tabla) = Row1("BDE" & Tabref)
                Row2("EST" & Tabla) = Row1("EST" & Tabref)
                Row2("FPA" & Tabla) = Row1("FPA" & Tabref)
                Row2("AVI" & Tabla) = Row1("AVI" & Tabref)
                Row2("SRE" & Tabla) = Row1("SRE" & Tabref)
                ' For payments, JUS takes SRE cut to the field length of JUS.
                If Eor = "R" Then Row2("JUS" & Tabla) = Mid(Row1("SRE" & Tabref), 1, Version7.Lon_Campo("JUS" & Tabla))
                Row2(Cli & Tabla) = Row1(Cli & Tabref)
                ' For DURAN, non-PAG payments whose header Get_Cab finds (Pag False) get JUS from
                ' the first seven characters of NRECFP instead.
                If Eor = "R" And Empresa("DURAN") AndAlso Row1("DOC" & Tabref) <> "PAG" Then
                    Dim Dat4 As DataSet = Datos.Get_Cab(Pag, Row1("DOC" & Tabref), Row1("TIP" & Tabref), Row1(Ref & Tabref), "R", "*", False)
                    If Not Pag Then
                        Row2("JUS" & Tabla) = Mid(Dat4.Tables(0).Rows(0)("NRECFP"), 1, 7)
                    End If
                End If
                ' FALTA
                If Eor = "E" Then
                    ' IRE is the amount still due. On SqlServer a CAR in state R also subtracts
                    ' its COB amounts with OPECOB 31. For example, 500 due with 200 in such rows
                    ' gives 300.
                    Row2("IRE" & Tabla) = Version7.Fal_Car(Row1)
                    If SqlServer And Row1("ESTCAR") = "R" Then Row2("IRE" & Tabla) = Row2("IRE" & Tabla) - Datos.Sel("SELECT ISNULL(SUM(IMPCOB),0) FROM COB WHERE DOCCOB = '" & Row1("DOCCAR") & "' AND TIPCOB = '" & Row1("TIPCAR") & "' AND CDCCOB = " & Row1("CDCCAR") & " AND OPECOB = '31'", "", "", False, False, "", "", False).Tables(0).Rows(0)(0)
                Else
                    Row2("IRE" & Tabla) = Version7.Fal_Cpr(Row1)
                End If
                Row2("VTO" & Tabla) = Row1("FEV" & Tabref)
                If Est1 Then Row2("AUT" & Tabla) = "D"
                Row2("CON" & Tabla) = Con1
                Row2("CAM" & Tabla) = Row1("CAM" & Fic)
                ' ESTE PUEDE ESTAR PENDIENTE O ANULADO
                Version7.QuitarNulos(Row2, True, False, "")
                Dim Inserta As Boolean = True
                ' In pass 2, an ANT already staged for the same document, type, number and NRC is
                ' not inserted again, so ANT rows kept from pass 1 or earlier runs are not
                ' doubled.
                If Vez = 2 And Row2("DOC" & Tabla) = "ANT" Then
                    Dim Cad1c As String = "SELECT COUNT(*) FROM " & Tabla & " WHERE USU" & Tabla & " = '" & Comun_Publico.Glo_Usu & "' AND DOC" & Tabla & " = '" & Row2("DOC" & Tabla) & "' AND TIP" & Tabla & " = '" & Row2("TIP" & Tabla) & "' AND " & Ref & Tabla & " = " & Row2(Ref & Tabla) & " AND NRC" & Tabla & " = " & Row2("NRC" & Tabla)
                    Dim Dat2 As DataSet = Datos.Sel(Cad1c, "", "", False, False, "", "", False)
                    If Dat2.Tables(0).Rows(0)(0) > 0 Then Inserta = False
                End If
                If Ant AndAlso Eor = "R" Then
                    Dim Cada As String = "SELECT ESTCFP FROM CFP WHERE DOCCFP = '" & Row2("DOC" & Tabla) & "' AND TIPCFP = '" & Row2("TIP" & Tabla) & "' AND NUMCFP = " & Row2(Ref & Tabla)
                    Dim Dat2 As DataSet = Datos.Sel(Cada, "", "", False, False, "", "", False)
                    ' Skipped only when exactly one CFP row exists and its state is P. No row or
                    ' several rows still insert.
                    If Dat2.Tables(0).Rows.Count = 1 AndAlso Cadena(Dat2.Tables(0).Rows(0)(0)) = "P" Then Inserta = False
                End If
                If Inserta Then
                    Datos.Graba(Tabla, Row2, "A", "", False, "", "", "", "", "")
                End If
            Next
        Next

        GoTo Salir2
Siguiente: ' datos de cobro (por planilla)
        ' The COB path refuses to run when PORTA is "S".
        If Par("PORTA") = "S" Then
            MsgBox("Esta opción debe usarse sólo desde el servidor y no desde los portátiles")
            GoTo Salir2
        Else
            Dim Row1, Row2 As DataRow

            ' Condiciones is used here as received plus any VIS or special filter. The BDE clause
            ' removal above never ran on this path. The number column comes from Ref, so it is
            ' CDCCOB or CDPCOB.
            Dat = Datos.Sel("SELECT COB.*,FPACAR FROM COB INNER JOIN CAR ON DOCCOB = DOCCAR AND TIPCOB = TIPCAR AND CDCCOB = CDCCAR AND NRCCOB = NRCCAR WHERE ESTCCOB = 'P' AND " & Condiciones, "", "", False, False, "", "", False)
            For Each Row1 In Dat.Tables(0).Rows
                Row2 = Datos.New_row(Tabla)
                Row2("USU" & Tabla) = Comun_Publico.Glo_Usu
                Row2("COD" & Tabla) = 1 + Datos.Max_Campo(Tabla, "COD" & Tabla, "", "")
                Row2("DOC" & Tabla) = Row1("DOCCOB")
                Row2("TIP" & Tabla) = Row1("TIPCOB")
                Row2(Ref & Tabla) = Row1(Ref & "COB")
                Row2("NRC" & Tabla) = Row1("NRCCOB")
                Row2("ORD" & Tabla) = Row1("ORDCOB")
                Row2("BDE" & Tabla) = Row1("BDECOB")
                Row2("FPA" & Tabla) = Row1("FPACOB")
                Row2("VTO" & Tabla) = Row1("FEVCOB")
                Row2("IMP" & Tabla) = Row1("IMPCOB")
                ' FEC is set to the current date, not taken from COB.
                Row2("FEC" & Tabla) = Today
                Row2("ESTC" & Tabla) = Row1("ESTCCOB")
                Row2("CON" & Tabla) = Con1
                Row2("TAL" & Tabla) = Row1("TALCOB")
                Version7.QuitarNulos(Row2, True, False, "")
                Datos.Graba(Tabla, Row2, "A", "", False, "", "", "", "", "")
            Next
        End If
Salir2:
        Rnormal()
    End Sub
End Class
