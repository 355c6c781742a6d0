' Each routine upgrades the database schema by one version step. It derives the next version
' number from MiVersion and stamps VERSION.VER with an 'X'-prefixed copy of the current version.
' It then runs its DDL, each statement passed through Arregla_Sql before Datos.Sql. Finally it
' writes the new number to both MiVersion and VERSION.VER. Because every routine computes its
' target from whatever MiVersion holds, callers must run them one at a time in ascending order.
Imports System.Data.SqlClient
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports SelectPdf
Partial Public Class FR_INICIO
	Inherits System.Windows.Forms.Form


#Region "Variables"


#End Region

#Region "Versión 764 a 765"
	''' <summary>
	''' Creates the BAL table, loads one row per entry of the comma-separated BALANZAS setting, and
	''' removes the old BALANZAS, BALANALMS, BALANPVPS and BALVEN01..BALVEN10 keys from PAR.
	''' </summary>
	Sub Version_764_765()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		' Takes three characters from position 3 and adds one, keeping the first two characters.
		' For example, if MiVersion were "07764", this gives 764 + 1 = 765 and Nuevav = "07765".
		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		' VER keeps this 'X' mark until the final UPDATE at the end of the routine. If the routine
		' stops partway, the table still shows the 'X'-prefixed old version.
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		' Only when Iniciando7 is set do later failing statements get skipped, with execution
		' continuing at the next line. Otherwise an error leaves the routine with VER still
		' 'X'-marked. The UPDATE above runs before this line, so it is never covered.
		If Iniciando7 Then On Error Resume Next

		Sql = "CREATE TABLE BAL ( CODBAL VARCHAR(10) NOT NULL , " &
								" DESBAL VARCHAR(50) , " &
								" ACTBAL CHAR(1) , " &
								" ALMBAL INTEGER , " &
								" PVPBAL CHAR(1) , " &
								" DNSBAL VARCHAR(20) , " &
								" PUEBAL VARCHAR(5) , " &
								" OPEBAL VARCHAR(65) , " &
								" FUEBAL DATE , " &
								" HUEBAL DECIMAL , " &
								" DUEBAL MEMO , " &
								" FURBAL DATE , " &
								" HURBAL DECIMAL , " &
								" DURBAL MEMO , " &
								" OBSBAL MEMO" & " )"
		' DDL in this file goes through Arregla_Sql, while the UPDATE and DELETE statements are
		' sent to Datos.Sql unchanged.
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		' SQL Server gets a clustered primary key on CODBAL. Any other engine gets a unique index
		' with the same name, so CODBAL is unique either way.
		If SqlServer Then
			Sql = "ALTER TABLE [BAL] WITH NOCHECK ADD CONSTRAINT [I_BAL] PRIMARY KEY CLUSTERED ([CODBAL]) ON [PRIMARY]"
			Datos.Sql(Sql)
		Else
			Sql = "CREATE UNIQUE INDEX [I_BAL] ON [BAL]([CODBAL])"
			Datos.Sql(Sql)
		End If

		' When BALANZAS is empty, no BAL rows are created, but the PAR deletions below still run.
		If Par("BALANZAS") <> "" Then
			Dim Campos() As String = Get_Campos_Coma(Par("BALANZAS"))
			' Reads elements 1 through UBound and skips index 0. CODBAL takes the element's
			' position, so the first listed entry gets code 1.
			For n_Fila As Integer = 1 To UBound(Campos)
				Dim Fila As DataRow = New_row("BAL")
				Fila("CODBAL") = n_Fila
				Fila("ACTBAL") = "S"
				' Colons are turned into semicolons so Get_Campos_PuntiComa can split the entry.
				' Its element 1 fills DNSBAL, which DESBAL also copies, and element 2 fills
				' PUEBAL.
				Fila("DNSBAL") = Get_Campos_PuntiComa(Replace(Campos(n_Fila), ":", ";"))(1)
				Fila("PUEBAL") = Get_Campos_PuntiComa(Replace(Campos(n_Fila), ":", ";"))(2)
				' The n_Fila-th element of BALANALMS and BALANPVPS is paired with the n_Fila-th
				' scale, so those lists are indexed by the same position as BALANZAS.
				Fila("ALMBAL") = Get_Campos_Coma(Par("BALANALMS"))(n_Fila)
				Fila("PVPBAL") = Get_Campos_Coma(Par("BALANPVPS"))(n_Fila)
				Fila("DESBAL") = Fila("DNSBAL")
				Dim Operadores As String = ""
				' Joins every non-empty BALVEN01..BALVEN10 value with ';'. The same operator
				' string is written to every scale row.
				For Pos_Ope As Integer = 1 To 10
					If Par("BALVEN" & Format(Pos_Ope, "00")) <> "" Then
						Operadores += Par("BALVEN" & Format(Pos_Ope, "00")) & ";"
					End If
				Next
				' Strips the trailing ';'. For example, BALVEN01 = "A" and BALVEN03 = "B" build
				' "A;B;", which becomes "A;B". With no values, OPEBAL is not assigned before
				' QuitarNulos.
				If Operadores <> "" Then
					Operadores = Mid(Operadores, 1, Len(Operadores) - 1)
					Fila("OPEBAL") = Operadores
				End If
				QuitarNulos(Fila)
				Datos.Graba("BAL", Fila, "A")
			Next
		End If

		' These deletions come after the loop because the loop still reads the same keys through
		' Par.
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALANZAS'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALANALMS'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALANPVPS'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN01'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN02'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN03'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN04'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN05'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN06'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN07'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN08'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN09'"
		Datos.Sql(Sql)
		Sql = "DELETE FROM PAR WHERE CODPAR = 'BALVEN10'"
		Datos.Sql(Sql)

		' MiVersion is updated before VER so the next routine in the chain starts from 765.
		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 763 a 764"
	''' <summary>
	''' Adds the one-character TSNOPEHOR column to OPEHOR, then fills it for existing rows.
	''' </summary>
	Sub Version_763_764()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		Sql = "ALTER TABLE OPEHOR ADD TSNOPEHOR CHAR(1)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		' The UPDATE has no WHERE clause, so every row already in OPEHOR gets 'S'. Rows inserted
		' later get whatever the insert supplies.
		Sql = "UPDATE OPEHOR SET TSNOPEHOR = 'S'"
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 762 a 763"
	''' <summary>
	''' Adds the same three columns to each of CAC, CPC and CRC: a CHAR(1) flag, a DATETIME and a
	''' CHAR(10). Each column name ends in its table's name.
	''' </summary>
	Sub Version_762_763()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		' With error skipping active, a failure on one ALTER does not stop the remaining eight.
		Sql = "ALTER TABLE CAC ADD EMSONCAC CHAR(1)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CAC ADD EMFECCAC DATETIME"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CAC ADD EMUSUCAC CHAR(10)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CPC ADD EMSONCPC CHAR(1)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CPC ADD EMFECCPC DATETIME"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CPC ADD EMUSUCPC CHAR(10)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CRC ADD EMSONCRC CHAR(1)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CRC ADD EMFECCRC DATETIME"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE CRC ADD EMUSUCRC CHAR(10)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)


		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 761 a 762"
	''' <summary>
	''' Adds a single CHAR(3) column, PREPEDDCO, to DCO, using the same version header and footer as
	''' the other steps.
	''' </summary>
	Sub Version_761_762()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		Sql = "ALTER TABLE DCO ADD PREPEDDCO CHAR(3)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 760 a 761"
	''' <summary>
	''' Adds CODOK VARCHAR(15) to ETIEAN.
	''' </summary>
	Sub Version_760_761()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		Sql = "ALTER TABLE ETIEAN ADD CODOK VARCHAR(15)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 759 a 760"
	''' <summary>
	''' Adds a VARCHAR(30) column to four tables. ETIEAN and ETI both get a column named PAGETI,
	''' while ENV gets PAGENV and ETX gets PAGETX.
	''' </summary>
	Sub Version_759_760()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		Sql = "ALTER TABLE ENV ADD PAGENV VARCHAR(30)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE ETIEAN ADD PAGETI VARCHAR(30)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE ETI ADD PAGETI VARCHAR(30)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE ETX ADD PAGETX VARCHAR(30)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 758 a 759"
	''' <summary>
	''' Changes the type of the existing CO1ART column and adds EANPATART to ART.
	''' </summary>
	Sub Version_758_759()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		' This is ALTER COLUMN rather than ADD, so existing CO1ART data must fit VARCHAR(20) for
		' the statement to succeed.
		Sql = "ALTER TABLE ART ALTER COLUMN CO1ART VARCHAR(20)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE ART ADD EANPATART VARCHAR(90)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 757 a 758"
	''' <summary>
	''' Adds SRECAPARA VARCHAR(30) to ARA.
	''' </summary>
	Sub Version_757_758()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		Sql = "ALTER TABLE ARA ADD SRECAPARA VARCHAR(30)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 756 a 757"
	''' <summary>
	''' Adds TIPENV VARCHAR(10) to ENV. Version_759_760 later adds PAGENV to the same table, which
	''' is one reason the steps must run in order.
	''' </summary>
	Sub Version_756_757()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		Sql = "ALTER TABLE ENV ADD TIPENV VARCHAR(10)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

#Region "Versión 755 a 756"
	''' <summary>
	''' The earliest step here adds three VARCHAR(65) text columns, TXT1 to TXT3, to ETIEAN.
	''' </summary>
	Sub Version_755_756()
		Dim Nuevav As String
		Dim Siguiente As Integer
		Dim Sql As String

		Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
		Nuevav = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
		Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
		Datos.Sql(Sql)
		Depura("Actualizando versión " & MiVersion & " a " & Nuevav & " " & Datos_Catalogo_Usuario())
		Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nuevav & ". Espere..."
		Cursor.Current = Cursors.WaitCursor
		Application.DoEvents()
		If Iniciando7 Then On Error Resume Next

		' ETIEAN receives further columns in Version_759_760 and Version_760_761, so this step
		' must run before those.
		Sql = "ALTER TABLE ETIEAN ADD TXT1 VARCHAR(65)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE ETIEAN ADD TXT2 VARCHAR(65)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		Sql = "ALTER TABLE ETIEAN ADD TXT3 VARCHAR(65)"
		Sql = Arregla_Sql(Sql)
		Datos.Sql(Sql)

		MiVersion = Nuevav
		Sql = "UPDATE VERSION SET VER = '" & Nuevav & "'"
		Datos.Sql(Sql)
		Abriendo.Text = "Nueva versión " & Nuevav & " actualizada"
		Application.DoEvents()

	End Sub
#End Region

End Class
