Imports System.Data.SqlClient
Imports Meltavia.Form_Sustituir_Archivo

Partial Public Class FR_MANT
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Applies a supplier's open advances (ANT, type 0, PAG &gt; 0, state not X or R, dated from
	''' 01/01/1999 to HFecha) to the payable Doc/Tip/Num/Nrc through Union_Recibos, earliest due
	''' date first. A blank Nrc means "1". For ASOVEX a summary text is built into AVICFP.
	''' </summary>
	Private Sub Compensa_Anticipos_Pro(ByVal Doc As String, ByVal Tip As String, ByVal Num As String, ByVal Nrc As String,
		ByVal FechaAnotacion As String, ByVal HFecha As String)

		Dim Sa As Boolean
		Dim DsRec As DataSet
		Dim DsCab As DataSet
		Dim DsCpr As DataSet
		Dim DsRec2 As DataSet
		Dim Drw As DataRow
		Dim Avi As String = ""
		Dim Ya As Boolean
		Dim Imp As Double
		Dim ImpComp As Double
		Dim ImpMax As Double
		Dim Total As Double

		If Nada(Nrc, True) Then
			Nrc = "1"
		End If

		DsCab = Get_Cab(Sa, Doc, Tip, Num, "R", "*", False)
		If Not Sa Then
			If Empresa("ASOVEX") Then
				Avi = "Total Fra. " & mk_edit("1", DsCab.Tables(0).Rows(0).Item("TOTCFP"), False) & "e"
			End If

			' Passes repeat while any advance was applied, since each Union_Recibos changes the
			' balances. The loop ends with a pass that applies nothing.
			Do
				Ya = False

				'Obtiene los anti
				DsRec = Sel("SELECT * FROM CPR WHERE PROCPR = " & DsCab.Tables(0).Rows(0).Item("PROCFP") &
							Construct("01/01/1999:" & HFecha, "FECCPR", "F", False) &
							" AND TIPCPR = '0' AND DOCCPR='ANT' AND PAGCPR>0 AND ESTCPR<>'X' AND ESTCPR <>'R' ORDER BY FEVCPR,CDPCPR",
							"", "", False, False, "", "", False)


				For Each Drw In DsRec.Tables(0).Rows
					Imp = Fal_Cpr(Drw)


					' The payable is read again for each advance, so ImpMax reflects the earlier
					' applications. If it is missing the method leaves without saving AVICFP.
					DsCpr = Get_Cpr(Sa, Doc, Tip, Num, Nrc, "*", False)
					If Sa Then
						Exit Sub
					End If

					ImpMax = Fal_Cpr(DsCpr.Tables(0).Rows(0))
					' The advance amount is negative and is capped by what the payable still owes.
					' With -300 available and 200 owed it gives -200. With -100 it gives -100.
					If (0 - Imp) > ImpMax Then
						ImpComp = -ImpMax
					Else
						ImpComp = Imp
					End If

					' A zero amount is skipped without setting Ya, so a fully paid payable ends
					' the Do loop.
					If ImpComp = 0 Then Continue For

					If Empresa("ASOVEX") Then
						If InStr(Avi, "compensados") = 0 Then
							Avi = Avi & vbCrLf & vbCrLf & "Anticipos compensados:"
						End If

						Dim Pos As Int16 = InStr(Cadena(Drw.Item("AVICPR")), Chr(13))
						Dim Av As String
						If Pos > 0 Then
							Av = Mid(Cadena(Drw.Item("AVICPR")), 1, Pos - 1)
						Else
							Av = Cadena(Drw.Item("AVICPR"))
						End If
						Avi = Avi & vbCrLf & vbTab & Drw.Item("FECCPR") & vbTab & mk_edit("1", -ImpComp, False) & vbTab & Av
					End If
					Union_Recibos(True, "", "", Drw.Item("DOCCPR"), Drw.Item("TIPCPR"), Drw.Item("CDPCPR"), Drw.Item("NRCCPR"), Doc, Tip, Num, Nrc, "R", ImpComp, FechaAnotacion)

					Ya = True
				Next

			Loop While Ya

			If Empresa("ASOVEX") Then
				If InStr(Avi, "compensados") > 0 Then
					DsRec2 = Sel("SELECT * FROM CPR WHERE PROCPR = " & DsCab.Tables(0).Rows(0).Item("PROCFP") &
					Construct("01/01/1999:" & HFecha, "FECCPR", "F", False) & " AND DOCCPR = 'ANT' AND ESTCPR <> 'X' AND VA2CPR <> " & Num,
					"", "", False, False, "", "", False)

					For Each Drw In DsRec2.Tables(0).Rows
						If InStr(Avi, "compensados") = 0 Then
							Avi = Avi & vbCrLf & vbCrLf & "Anticipos compensados:"
						End If
						Dim Pos As Int16 = InStr(Cadena(Drw.Item("AVICPR")), Chr(13))
						Dim Av As String
						If Pos > 0 Then
							Av = Mid(Cadena(Drw.Item("AVICPR")), 1, Pos - 1)
						Else
							Av = Cadena(Drw.Item("AVICPR"))
						End If
						Avi = Avi & vbCrLf & vbTab & Drw.Item("FECCPR") & vbTab & mk_edit("1", -Fal_Cpr(Drw), False) & vbTab & Av
					Next

					DsCpr = Get_Cpr(Sa, Doc, Tip, Num, Nrc, "*", False)
					If Sa Then
						Exit Sub
					End If

					ImpMax = Fal_Cpr(DsCpr.Tables(0).Rows(0))

					'Total en Pendiente
					Total = ImpMax + Sel("SELECT ISNULL(SUM(IMPCPR-PAGCPR),0) FROM CPR WHERE PROCPR = " & DsCab.Tables(0).Rows(0).Item("PROCFP") &
					Construct("01/01/1999:" & HFecha, "FECCPR", "F", False) & " AND DOCCPR = 'ANT' AND ESTCPR <> 'X'",
					"", "", False, False, "", "", False).Tables(0).Rows(0).Item(0)

					Avi = Avi & vbCrLf & vbCrLf & "Total a pagar:" & mk_edit("1", Total, False) & "e"
				End If

				'Actualiza el CAB con lo que va pagando
				DsCab.Tables(0).Rows(0).Item("AVICFP") = Avi
				Graba("CFP", DsCab.Tables(0).Rows(0), "S", "", False, "", "AVICFP", "", "", "")
			End If

		End If

	End Sub

End Class
