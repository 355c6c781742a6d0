Imports CrystalDecisions.CrystalReports.Engine
Imports Meltavia.Clases

Partial Public Class FR_MANT
	Inherits Form

	''' <summary>
	''' Re-evaluates the header state of a document after its lines change, and only when that state
	''' is P or A. For PED documents it sets X when every line's C01–C20 values are each no greater
	''' than the matching S01–S20 values and at least one line exists. Otherwise it sets A when any
	''' S value is nonzero, and leaves the state as it was in every other case.
	''' </summary>
	Private Sub Graba_Docu_Tyc(Doc As String, Tip As String, Ser As String, Num As String, Eor As String)
		Dim Cab As DataSet = Nothing

		Dim error_ As Boolean
		Dim Rs As DataSet

		Dim Cabe As String, Deta As String

		' "E" selects the CDCTC/DDCTC pair and any other value selects CDPTC/DDPTC; field names
		' are built as prefix plus table, e.g. "EST" + "CDCTC" gives ESTCDCTC.
		If Eor = "E" Then
			Cabe = "CDCTC"
			Deta = "DDCTC"
		Else
			Cabe = "CDPTC"
			Deta = "DDPTC"
		End If

		Rs = Datos.Get_Cab_Tyc(error_, Doc, Tip, Ser, Num, Eor, "*", False)

		If Not error_ Then
			' Headers in any state other than P or A are left untouched.
			If Not (Rs.Tables(0).Rows(0).Item("EST" + Cabe) = "P" Or Rs.Tables(0).Rows(0).Item("EST" + Cabe) = "A") Then Exit Sub

			'Modifica estado a X si todas las líneas enlazadas
			If Doc = "PED" Then

				' Returns the lines where at least one of the twenty C columns exceeds its S
				' counterpart, so an empty result means every line is fully covered.
				Cab = Datos.Sel("SELECT DOC" + Deta + " FROM " + Deta + " WHERE NOT ( C01" + Deta + " <= S01" + Deta + " AND C02" + Deta + " <= S02" + Deta + " AND C03" + Deta + " <= S03" + Deta + " AND C04" + Deta + " <= S04" + Deta + " AND C05" + Deta + " <= S05" + Deta + " AND C06" + Deta + " <= S06" + Deta + " AND C07" + Deta + " <= S07" + Deta + " AND C08" + Deta + " <= S08" + Deta + " AND C09" + Deta + " <= S09" + Deta + " AND C10" + Deta + " <= S10" + Deta + " AND C11" + Deta + " <= S11" + Deta + " AND C12" + Deta + " <= S12" + Deta + " AND C13" + Deta + " <= S13" + Deta + " AND C14" + Deta + " <= S14" + Deta + " AND C15" + Deta + " <= S15" + Deta + " AND C16" + Deta + " <= S16" + Deta + " AND C17" + Deta + " <= S17" + Deta + " AND C18" + Deta + " <= S18" + Deta + " AND C19" + Deta + " <= S19" + Deta + " AND C20" + Deta + " <= S20" + Deta + " )  AND DOC" + Deta + " = '" + Doc + "' AND TIP" + Deta + " = '" + Tip + "' AND SER" + Deta + " = '" + Ser + "' AND NUM" + Deta + " = " + Num, "", "", False, False, "", "", False)

				If Cab.Tables(0).Rows.Count = 0 Then

					'Si he llegado hasta aquí es que hay servido en todas las líneas de todos los pedidos
					Cab = Datos.Sel("SELECT DOC" + Deta + " FROM " + Deta + " WHERE  DOC" + Deta + " = '" + Doc + "' AND TIP" + Deta + " = '" + Tip + "' AND SER" + Deta + " = '" + Ser + "' AND NUM" + Deta + " = " + Num, "", "", False, False, "", "", False)

					' Without this second count a document with no lines would also give an empty
					' result above and be wrongly moved to X.
					If Cab.Tables(0).Rows.Count > 0 Then 'Ese documento TIENE ALGO servido
						Rs.Tables(0).Rows(0).Item("EST" + Cabe + "") = "X"
						' The web sync runs only when SRE does not start with CAR, NRE starts with
						' WEB and NRE does not yet contain "completed".
						If Mid(Rs.Tables(0).Rows(0).Item("SRE" + Cabe), 1, 3) <> "CAR" And Mid(Rs.Tables(0).Rows(0).Item("NRE" + Cabe), 1, 3) = "WEB" And InStr(Rs.Tables(0).Rows(0).Item("NRE" + Cabe), "completed") = 0 Then
							Dim Rs2 As DataSet = Datos.Sel("SELECT DOCCDCTC, TIPCDCTC, SERCDCTC, NUMCDCTC, EMACLI, SRE2CDCTC, OPECDCTC FROM CDCTC INNER JOIN CLI ON CLICDCTC = CODCLI WHERE DOCCDCTC = '" + Doc + "' AND TIPCDCTC = '" + Tip + "' AND SERCDCTC = '" + Ser + "' AND NUMCDCTC = " + Num, "", "", False, False, "", "", False)
							' Needs a value in SRE2CDCTC, which is passed as the order identifier,
							' and an empty OPECDCTC.
							If Not Nada(Rs2.Tables(0).Rows(0).Item("SRE2CDCTC"), True) And Nada(Rs2.Tables(0).Rows(0).Item("OPECDCTC"), True) Then
								Cambia_Estado_Pedido_Woocommerce(Cadena(Rs2.Tables(0).Rows(0).Item("SRE2CDCTC")), "completed")
								' Writing 'WEB wc-completed' puts "completed" into NRE, so the
								' check above fails on later calls and the status change is not
								' sent again.
								Datos.Sql("UPDATE CDCTC SET NRECDCTC = 'WEB wc-completed' WHERE DOCCDCTC = '" & Rs2.Tables(0).Rows(0).Item("DOCCDCTC") & "' AND TIPCDCTC = '" & Rs2.Tables(0).Rows(0).Item("TIPCDCTC") & "' AND SERCDCTC = '" & Rs2.Tables(0).Rows(0).Item("SERCDCTC") & "' AND NUMCDCTC = '" & Rs2.Tables(0).Rows(0).Item("NUMCDCTC") & "'", "", False, True)
							End If
						End If
						' The header row is saved only after the X state and any web update have
						' been handled.
						Datos.Graba(Cabe, Rs.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
						' The on-screen field and message apply only when the form has a control
						' for the state.
						If Existe_Texto("EST" + Cabe) Then
							Texto("EST" + Cabe).Text = "X"
							MsgBox("El documento pasó a estado X por estar todas sus líneas enlazadas")
						End If
					End If
				Else

					'Si hay algo servido en alguna línea el documento pasa a estado A
					Cab = Datos.Sel("SELECT DOC" + Deta + " FROM " + Deta + " WHERE ( S01" + Deta + " <> 0 OR S02" + Deta + " <> 0 OR S03" + Deta + " <> 0 OR S04" + Deta + " <> 0 OR S05" + Deta + " <> 0 OR S06" + Deta + " <> 0 OR S07" + Deta + " <> 0 OR S08" + Deta + " <> 0 OR S09" + Deta + " <> 0 OR S10" + Deta + " <> 0 OR S11" + Deta + " <> 0 OR S12" + Deta + " <> 0 OR S13" + Deta + " <> 0 OR S14" + Deta + " <> 0 OR S15" + Deta + " <> 0 OR S16" + Deta + " <> 0 OR S17" + Deta + " <> 0 OR S18" + Deta + " <> 0 OR S19" + Deta + " <> 0 OR S20" + Deta + " <> 0 )  AND DOC" + Deta + " = '" + Doc + "' AND TIP" + Deta + " = '" + Tip + "' AND SER" + Deta + " = '" + Ser + "' AND NUM" + Deta + " = " + Num, "", "", False, False, "", "", False)

					' Any nonzero S value on any line is enough for A; with none, the state stays
					' P or A as loaded.
					If Cab.Tables(0).Rows.Count > 0 Then
						Rs.Tables(0).Rows(0).Item("EST" + Cabe + "") = "A"
						Datos.Graba(Cabe, Rs.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
						If Existe_Texto("EST" + Cabe) Then
							Texto("EST" + Cabe).Text = "A"
						End If
					End If
				End If
			End If

			' Cab is Nothing here when Doc is not PED, because no query ran.
			If Cab IsNot Nothing Then
				Cab.Dispose()
				Cab = Nothing
			End If

			If Rs IsNot Nothing Then
				Rs.Dispose()
				Rs = Nothing
			End If

		End If

	End Sub

End Class
