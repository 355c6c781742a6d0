' Copies rows from a source (an Access file, a SQL Server database, or a file fetched by FTP) into
' a destination table in Access or SQL Server, or into a file sent by FTP. The copy is driven
' either by a CFGTRA row chosen by Codigo or, when Codigo is empty, by the origin, destination,
' table and field parameters. The source query is built and filtered first. Each source row is
' then mapped by position onto a new destination row, which goes to Graba. Fila_Comun carries rows
' into Procesa_Acciones before and after mapping. Global connection flags are switched for the
' destination and restored afterwards.
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Partial Public Class FR_MANT
	Inherits System.Windows.Forms.Form

	Private Function Procesa_Traspaso(ByVal Codigo As String, ByVal Cond As String,
									  ByVal MOrigen As String, ByVal MDestino As String, ByVal MTablaOrigen As String, ByVal MTablaDest As String, ByVal MGraba As String, ByVal MCamposOri As String, ByVal MCamposDest As String, ByVal MAccionesFinal As String, ByVal Password As String) As String
		' El traspaso normal solo realiza: insert o actualización en otra tabla

		Dim fTrasl As DataTable = New DataTable()
		Dim fColum As DataColumn = New DataColumn()

		Dim iPos As Short
		Dim MPalabras() As String
		Dim RsOrigen As DataSet
		Dim FilaO As DataRow

		' A task run in a PORTA installation with no network returns "NO" at once, before any
		' query is built.
		If Par("PORTA") = "S" And Ejecutando_Tarea Then
			If My.Computer.Network.IsAvailable = False Then
				Procesa_Traspaso = "NO"
				Exit Function
			End If
		End If


		If Empresa("IXNERIO") And Par("PORTA") = "S" Then
			If Valor(Par("TIE")) = 70 Then
				Cond = Replace(Cond, "AGECLI = 70", "(AGECLI = 70 OR ISNULL(AG2CLI,0) = 70) ")
				Cond = Replace(Cond, "AGECAR = 70", "(AGECAR = 70 OR CLICAR IN (SELECT CODCLI FROM CLI XHERE AG2CLI = 70) ) ")
				Cond = Replace(Cond, "AGECOB = 70", "(AGECOB = 70 OR CLICOB IN (SELECT CODCLI FROM CLI XHERE AG2CLI = 70) ) ")
				Cond = Replace(Cond, "AGECPC = 70", "(AGECPC = 70 OR CLICPC IN (SELECT CODCLI FROM CLI XHERE AG2CLI = 70) ) ")
			End If
			' Widens each agent filter to also match the secondary agent, e.g. with TIE 12,
			' "AGECLI = 12" becomes "(AGECLI = 12 OR ISNULL(AG2CLI,0) = 12) ". The subqueries are
			' spelled XHERE so the later WHERE checks and the WHERE-to-AND replacement leave them
			' alone; they become WHERE again only in the SQL Server source path.
			Cond = Replace(Cond, "AGECLI = " & Par("TIE"), "(AGECLI = " & Par("TIE") & " OR ISNULL(AG2CLI,0) = " & Par("TIE") & ") ")
			Cond = Replace(Cond, "AGECAR = " & Par("TIE"), "(AGECAR = " & Par("TIE") & " OR CLICAR IN (SELECT CODCLI FROM CLI XHERE AG2CLI = " & Par("TIE") & ") ) ")
			Cond = Replace(Cond, "AGECOB = " & Par("TIE"), "(AGECOB = " & Par("TIE") & " OR CLICOB IN (SELECT CODCLI FROM CLI XHERE AG2CLI = " & Par("TIE") & ") ) ")
			Cond = Replace(Cond, "AGECPC = " & Par("TIE"), "(AGECPC = " & Par("TIE") & " OR CLICPC IN (SELECT CODCLI FROM CLI XHERE AG2CLI = " & Par("TIE") & ") ) ")
			If Codigo = "CEN-TIE-CPC" Or Codigo = "CEN-TIE-DPC" Then
				' Makes sure agent codes 1 to 1000 exist in AGE by inserting a placeholder row for
				' each missing one.
				For iPos = 1 To 1000
					If Not Existe_Age(iPos) Then
						Sql("INSERT INTO AGE(CODAGE,NOMAGE) VALUES (" & iPos & ",'CREADO POR RECEPCIÓN DE PEDIDOS')")
					End If
				Next
				' Builds "CLICPC IN (c1,c2,...)" from every local client code and adds it to the
				' condition as an alternative match, then ANDs it onto the whole condition.
				RsOrigen = Sel("SELECT CODCLI FROM CLI")
				Dim MCpc As String = " CLICPC IN ("
				For Each FilaO In RsOrigen.Tables(0).Rows
					MCpc = MCpc & FilaO("CODCLI") & ","
				Next
				MCpc = Mid(MCpc, 1, Len(MCpc) - 1) & ")"
				Cond = Replace(Cond, "AGECPC = " & Par("TIE"), "AGECPC = " & Par("TIE") & " OR ( " & MCpc)
				Cond = "(" & Cond & ") AND " & MCpc & " ) "
			End If
		End If



		' Only users whose name starts with TAREAS, administrators, PORTA installations or
		' NORRALIN companies may run transfers.
		If Mid(Glo_Usu, 1, 6) <> "TAREAS" And
		   Not Glo_EsAdmin And Par("PORTA") <> "S" And Not Empresa("NORRALIN") Then
			MsgBox("Sólo el usuario ADMIN puede realizar traspasos de información")
			Procesa_Traspaso = "NO"
			Exit Function
		End If

		' With TIE 88 the agent filter is widened: a condition mentioning TC1 becomes "1=1", and
		' e.g. "AGECLI = 88" becomes "AGECLI > 0".
		If Par("TIE") = 88 Then
			If InStr(Cond, "TC1") > 0 Then Cond = "1=1"
			If InStr(Cond, " = 88") > 0 Then Cond = Replace(Cond, " = 88", " > 0")
		End If

		Dim FuncionOk As Boolean = False
		Dim RsDestino_Real As DataSet = Nothing
		Dim RsDestino_Busca_Campos As DataSet = Nothing
		Dim MCodigoCfg As String = ""
		Dim RsDescripcion As DataSet = Nothing
		RsOrigen = Nothing
		Dim Campos_Avisados As String = ""

		' Rarena is skipped for PORTA tasks, the same guard used in the SQL Server row loop.
		If Not (Par("PORTA") = "S" And Ejecutando_Tarea) Then
			Rarena()
		End If

		' A condition without WHERE gets one, so "AGECLI = 5" becomes "WHERE AGECLI = 5".
		If Not Nada(Cond) AndAlso InStr(UCase(Cond), "WHERE") = 0 Then
			Cond = "WHERE " & Cond
		End If

		Dim Reana As Boolean
		Dim No_Carga_Ram_Anterior As Boolean
		Dim Depura_Fic_Anterior As Boolean

		Dim RsDestino As DataSet

		Dim FilaD As DataRow

		Dim MQue As String

		Dim MEn1 As String
		Dim MEn2 As String

		Dim MTexto As String
		Dim MQue1 As String
		Dim MMensaje As String
		Dim MTablaOri As String
		Dim MTablaDestFin As String
		Dim MsCampos As String
		Dim MAntesDestino As String
		Dim i1 As Integer

		Dim CnWms As Boolean
		Dim Con_Config As Boolean
		Dim SiempreAbierta As Boolean
		Dim Sql_ServerAnterior As Boolean


		' Reana selects the mode: True reads every setting from the CFGTRA row for Codigo, False
		' uses the function's parameters.
		If Not Nada(Codigo) Then
			Reana = True
			Msg1.Text = Codigo & " Leyendo datos....."
			Mensaje_Ayuda = ""
			iMensaje_Ayuda = 0
			Application.DoEvents()
		Else
			Reana = False
			Msg1.Text = MTablaOrigen & " Leyendo datos....."
			Mensaje_Ayuda = ""
			iMensaje_Ayuda = 0
			Application.DoEvents()
		End If

		If Reana = True Then

			' These two codes rewrite their own CFGTRA row on each run, deleting it and recreating
			' it before the lookup below, so the stored definition always matches these values.
			If Codigo = "ART-JALTEDOR" Then
				Sql("DELETE FROM CFGTRA WHERE CODCFGTRA = '" & Replace(Codigo, "'", "''") & "'")
				FilaD = New_row("CFGTRA")
				FilaD("CODCFGTRA") = Codigo
				FilaD("DESCFGTRA") = "Artículos (jaltedor) --------> dordevia"
				FilaD("EN1CFGTRA") = AppDrive & "\SOFYSDAT\JALTEDOR\BRALETRO.MDB"
				FilaD("EN2CFGTRA") = "ART"
				FilaD("EN3CFGTRA") = "SELECT CODART, DESART, TE1ART,TE2ART,FAMART,PV1ART,PROART,DT1ART FROM ART"
				FilaD("SA1CFGTRA") = "BRALETRO.MDB"
				FilaD("SA2CFGTRA") = "ART"
				FilaD("SA3CFGTRA") = "CODART,DESART,TE1ART,TE2ART,FAMART,PV1ART,PROART,ENVART"
				QuitarNulos(FilaD)
				Graba("CFGTRA", FilaD)
			End If
			If Codigo = "FAM-JALTEDOR" Then
				Sql("DELETE FROM CFGTRA WHERE CODCFGTRA = '" & Replace(Codigo, "'", "''") & "'")
				FilaD = New_row("CFGTRA")
				FilaD("CODCFGTRA") = Codigo
				FilaD("DESCFGTRA") = "Famílias (jaltedor) --------> dordevia"
				FilaD("EN1CFGTRA") = AppDrive & "\SOFYSDAT\JALTEDOR\BRALETRO.MDB"
				FilaD("EN2CFGTRA") = "FAM"
				FilaD("EN3CFGTRA") = "SELECT CODFAM,NOMFAM FROM FAM"
				FilaD("SA1CFGTRA") = "BRALETRO.MDB"
				FilaD("SA2CFGTRA") = "FAM"
				FilaD("SA3CFGTRA") = "CODFAM,NOMFAM"
				QuitarNulos(FilaD)
				Graba("CFGTRA", FilaD)
			End If

			MCodigoCfg = ""

			' Single quotes in the code are doubled before being put in the SQL literal.
			RsDescripcion = Sel("SELECT * FROM CFGTRA WHERE CODCFGTRA = '" & Replace(Codigo, "'", "''") & "'")
			' A missing table and an empty result both mean the code is unknown, and the function
			' returns "NO".
			If RsDescripcion.Tables.Count = 0 Then
				MsgBox("Código trasvase " & Codigo & " no encontrado")
				Procesa_Traspaso = "NO"
				Exit Function
			End If

			If RsDescripcion.Tables(0).Rows.Count = 0 Then
				MsgBox("Código trasvase " & Codigo & " no encontrado")
				Procesa_Traspaso = "NO"
				Exit Function
			End If

			MCodigoCfg = RsDescripcion.Tables(0).Rows(0).Item("CODCFGTRA")

			QuitarNulos(RsDescripcion.Tables(0).Rows(0))


			' A TIPCFGTRA of "S" hands the whole job to Procesa_Traspaso_SqlInstruc, and this
			' function then returns "NO" whatever that call did.
			If Cadena(RsDescripcion.Tables(0).Rows(0)("TIPCFGTRA")) = "S" Then
				Procesa_Traspaso_SqlInstruc(RsDescripcion.Tables(0).Rows(0), Cond)
				Procesa_Traspaso = "NO"
				Exit Function
			End If

			' Statements in INICFGTRA run before the source is read.
			MEn1 = Cadena(RsDescripcion.Tables(0).Rows(0)("INICFGTRA"))
			If Not Nada(MEn1) Then
				Ejecuta_Instrucciones_Sql(MEn1)
			End If

			' The source comes from EN1CFGTRA; when that translates to empty, MOrigen is used
			' instead.
			MTexto = Cadena(RsDescripcion.Tables(0).Rows(0).Item("EN1CFGTRA"))
			MTexto = Traduce_Campos(MTexto)
			If MTexto = "" Then
				MTexto = Traduce_Campos(Cadena(MOrigen))
			End If

		Else
			MTexto = Traduce_Campos(Cadena(MOrigen))
		End If

		' Upper-casing lets the ".MDB" and ".ACCDB" checks below match lower-case file names.
		If InStr(MTexto, ".mdb") > 0 Or InStr(MTexto, ".accdb") > 0 Then
			MTexto = UCase(MTexto)
		End If

		' With no source given, the source is the current SQL Server database or the local
		' BRALETRO.MDB.
		If MTexto = "" Then
			If SqlServer Then
				MTexto = "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo &
					"|" & Glo_SqlUser & "|" & Glo_SqlPass
			Else
				MTexto = Glo_PathSin & "BRALETRO.MDB"
			End If
		End If

		' No_Carga_Ram is forced True for the transfer; each return after this point restores the
		' saved value.
		No_Carga_Ram_Anterior = No_Carga_Ram

		No_Carga_Ram = True

		If Reana = True Then
			MTablaOri = Cadena(RsDescripcion.Tables(0).Rows(0).Item("EN2CFGTRA"))
			MQue = Traduce_Campos(Cadena(RsDescripcion.Tables(0).Rows(0).Item("EN3CFGTRA")))
			' A bare field list is turned into a query, e.g. "CODFAM,NOMFAM" with table FAM
			' becomes "SELECT CODFAM,NOMFAM FROM FAM" (after Quita_Parentesis).
			If InStr(MQue, "SELECT") = 0 And InStr(MQue, "FROM") = 0 Then
			MQue = "SELECT " & Quita_Parentesis(MQue) & " FROM " & RsDescripcion.Tables(0).Rows(0).Item("EN2CFGTRA")
			End If
			MTablaDestFin = UCase(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA2CFGTRA")))
		Else
			MTablaOri = MTablaOrigen
			MQue = Traduce_Campos(Cadena(MCamposOri))
			If InStr(MQue, "SELECT") = 0 And InStr(MQue, "FROM") = 0 Then
			MQue = "SELECT " & Quita_Parentesis(MQue) & " FROM " & MTablaOrigen
			End If
			MTablaDestFin = UCase(Cadena(MTablaDest))
		End If

		' When the query already has WHERE, the condition's WHERE turns into AND, e.g. "WHERE Y=2"
		' becomes "AND Y=2".
		If InStr(MQue, "WHERE") > 0 And InStr(Cond, "WHERE") > 0 Then
			Cond = Replace(Cond, "WHERE", "AND")
		End If


		If InStr(MTexto, ".MDB") > 0 Or InStr(MTexto, ".ACCDB") > 0 Then
			RsOrigen = Sel_Mdb(MQue & " " & Cond, MTexto, Password)
		End If

		If InStr(MTexto, "SQLSERVER") > 0 Then
			' Usa_Conexion is held False while the source is read and put back afterwards,
			' including on the error exit.
			CnWms = Usa_Conexion
			Usa_Conexion = False
			MPalabras = Get_Campos(MTexto)
			' In the SQLSERVER|server|catalog|user|password form, field 2 goes through
			' Servidor_Ok, and a field 5 containing "##" is replaced using
			' Des_Catalogo_Usuario_Password with field 3. The string is then rebuilt with the same
			' separators.
			If UBound(MPalabras) >= 5 Then
				MPalabras(2) = Servidor_Ok(MPalabras(2))
				If InStr(MPalabras(5), "##") > 0 Then
					MPalabras(5) = Des_Catalogo_Usuario_Password(MPalabras(3), MPalabras(5))
				End If
				MTexto = MPalabras(1) & "|" & MPalabras(2) & "|" & MPalabras(3) & "|" & MPalabras(4) & "|" & MPalabras(5)
			End If
			Cond = Quita_and_final(Cond)
			' The amount column is replaced by an expression aliased back to IMPCAR, so the column
			' name seen by the mapping is unchanged. This only matches when IMPCAR sits between
			' commas in the list.
			If Codigo = "CEN-TIE-CAR" Then
				MQue = Replace(MQue, ",IMPCAR,", ",IMPCAR-DBO.FN_VIMPCOB(DOCCAR,TIPCAR,CDCCAR,NRCCAR) AS IMPCAR,")
			End If
			MQue = Replace(MQue, "AGECLI = 88 AND", "")
			Cond = Replace(Cond, "XHERE", "WHERE")
			' With an OR and no WHERE in the condition, a parenthesis is opened after the query's
			' WHERE and closed at the start of the condition, keeping the existing filter grouped.
			If InStr(Cond, "OR ") > 0 And InStr(Cond, "WHERE") = 0 Then
				Cond = Replace(Cond, "AND OR", "OR")
				Cond = ") " & Cond
				MQue = Replace(MQue, "WHERE", "WHERE (")
			End If
			' The condition must go before GROUP BY, so it is inserted there instead of appended.
			If InStr(MQue, "GROUP BY") > 0 Then
				MQue = Replace(MQue, "GROUP BY", " " & Cond & " GROUP BY")
			Else
				MQue = MQue & " " & Cond
			End If
			' Copies the source's AGE rows through Graba before the main query runs.
			If Empresa("IXNERIO") And Par("PORTA") = "S" Then
				If Valor(Par("TIE")) = 70 Then
					RsOrigen = Sel("SELECT CODAGE, NOMAGE FROM AGE",, Genera_Cnn(MTexto))
					For Each FilaO In RsOrigen.Tables(0).Rows
						Graba("AGE", FilaO)
					Next
				End If
			End If
			RsOrigen = Sel(MQue, , Genera_Cnn(MTexto))

			If RsOrigen.Tables.Count = 0 Then
				If Par("PORTA") <> "S" And Not Ejecutando_Tarea Then
					MsgBox("PROCESA_TRASPASO" & vbCrLf & "Servidor o datos origen incorrectos" & vbCrLf & vbCrLf & MQue & vbCrLf & vbCrLf & MTexto)
				End If
				Usa_Conexion = CnWms
				No_Carga_Ram = No_Carga_Ram_Anterior
				Procesa_Traspaso = "NO"
				Exit Function
			End If

			' An FTP destination is a file (sent below), not a table to look up.
			If InStr(Cadena(If(Reana, RsDescripcion.Tables(0).Rows(0).Item("SA1CFGTRA"), MDestino)), "FTP|") = 0 Then
				' WHERE 1=0 returns only the column layout of the local destination table; later
				' it is compared with the real destination.
				RsDestino_Busca_Campos = Sel("SELECT * FROM " & MTablaDestFin & " WHERE 1=0")
			End If

			Usa_Conexion = CnWms

		End If

		' An FTP source is downloaded first and then loaded into MTablaDestFin by
		' Recibe_1_Fic_Asc.
		If InStr(MTexto, "FTP|") > 0 Then
			Recibe_1_Fichero_ftp(MTablaOri, "ftp.transfer.example", "usuario@transfer.example", "<FTP_PASSWORD>", "/html/ficheros/zclientes")
			Recibe_1_Fic_Asc(MTablaDestFin, 0, False, "S", MTablaOri, "N", IdPantalla)
		Else

			' For text files, a table of string columns is built whose names are the first six
			' characters of each field in the query.
			If InStr(MTexto, ".ASC") > 0 Or InStr(MTexto, ".PRN") > 0 Or InStr(MTexto, ".TXT") > 0 Then
				MPalabras = Get_Campos(Quita_Parentesis(MQue))
				fTrasl = New DataTable()
				For iPos = 1 To UBound(MPalabras)
					fColum = New DataColumn()
					fColum.DataType = System.Type.GetType("System.String")
					fColum.ColumnName = Mid(MPalabras(iPos), 1, 6)
					fTrasl.Columns.Add(fColum)
				Next
				RsOrigen = New DataSet()
				RsOrigen.Tables.Add(fTrasl)
			End If

			If Reana Then
				MGraba = Cadena(RsDescripcion.Tables(0).Rows(0).Item("GRACFGTRA"))
			Else
				MGraba = MGraba
			End If

			' A GRACFGTRA or MGraba of "S" is passed to Graba as an empty string.
			If MGraba = "S" Then
				MGraba = ""
			End If

			Depura_Fic_Anterior = Depura_Fic

			Depura_Fic = False

			' The debug prompt appears only in development runs outside tasks, and it defaults to
			' No. An OBSCFGTRA containing "DEPURA" also turns debugging on.
			If Not Ejecutando_Tarea And (Glo_Desarrollo Or Glo_DesarrolloBraletro) Then
				If Not Nada(Codigo) Then
					If MsgBoxResult.Yes = MsgBox("Procesando " & Codigo & " ¿Genera depuración?", vbYesNo + vbDefaultButton2) Then
						Depura_Fic = True
					End If
				Else
					If MsgBoxResult.Yes = MsgBox("Procesando desde " & MTablaOrigen & " ¿Genera depuración?", vbYesNo + vbDefaultButton2) Then
						Depura_Fic = True
					End If
				End If
			End If

			If Reana Then
				MEn2 = Traduce_Campos(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA1CFGTRA")))
				If InStr(Cadena(RsDescripcion.Tables(0).Rows(0).Item("OBSCFGTRA")), "DEPURA") > 0 Then
					Depura_Fic = True
				End If
			Else
				MEn2 = MDestino
			End If

			' With no destination given, the current SQL Server database or the local BRALETRO.MDB
			' is used, as for the source.
			If MEn2 = "" Then
				If SqlServer Then
					MEn2 = "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo &
					"|" & Glo_SqlUser & "|" & Glo_SqlPass
				Else
					MEn2 = Glo_PathSin & "BRALETRO.MDB"
				End If
			End If

			' For an Access destination, the connection flags are saved, SqlServer is cleared, and
			' a connection to the file is opened and kept open. Every exit from this branch
			' restores the flags.
			If InStr(MEn2, ".MDB") > 0 Then

				Con_Config = Conexion_Siempre_Config

				CnWms = Usa_Conexion

				SiempreAbierta = Siempre_Abierta
				Sql_ServerAnterior = SqlServer

				SqlServer = False
				Comun_Publico.Conexion_Siempre_Config = False

				Conecta(Genera_Cnn(MEn2))
				Siempre_Abierta = True
				Conexion_Abre()
				Usa_Conexion = True

				If Reana = True Then
					' An empty field list becomes "*" in the in-memory config row, so the later
					' reads see "*" as well.
					If Nada(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA"))) Then
						RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA") = "*"
					End If
					MsCampos = Quita_Especiales(Quita_Parentesis(Traduce_Campos(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA")))))

					RsDestino = Sel("SELECT " & MsCampos & " FROM " & MTablaDestFin & " WHERE 1=0")
				Else
					If Cadena(MCamposDest) = "" Then
						MCamposDest = "*"
					End If
					MsCampos = Quita_Especiales(Quita_Parentesis(Cadena(MCamposDest)))

					RsDestino = Sel("SELECT " & MsCampos & " FROM " & MTablaDestFin & " WHERE 1=0")

				End If

				RsDestino.Tables(0).TableName = MTablaDestFin

				' "*" expands to the destination's own column names, e.g. "CODFAM,NOMFAM", so
				' MPalabras always holds explicit 1-based field names.
				If MsCampos = "*" Then
					MQue1 = ""
					For iPos = 0 To RsDestino.Tables(0).Columns.Count - 1
						MQue1 = MQue1 & UCase(RsDestino.Tables(0).Columns(iPos).ColumnName) & ","
					Next
					MQue1 = Mid(MQue1, 1, Len(MQue1) - 1)
					MPalabras = Get_Campos_Coma(MQue1)
				Else
					MPalabras = Get_Campos_Coma(MsCampos)
				End If
				For iPos = 1 To UBound(MPalabras)
					MPalabras(iPos) = Trim(MPalabras(iPos))
				Next
				Dim contador As Integer

				contador = 0

				' With no source table there is nothing to map, so the saved connection state is
				' restored before returning "NO".
				If RsOrigen.Tables.Count = 0 Then
					MsgBox("Definición incorrecta de datos")
					SqlServer = Sql_ServerAnterior
					Conecta(Genera_Cnn)
					Usa_Conexion = CnWms
					Conexion_Siempre_Config = Con_Config
					Siempre_Abierta = SiempreAbierta
					If SqlServer Then
						Conexion_Cierra()
					End If
					If Conexion_Siempre_Config Then
						Conecta(Genera_Cnn("CONFIG.MDB"))
					End If
					If Siempre_Abierta Then Conexion_Abre()
					No_Carga_Ram = No_Carga_Ram_Anterior
					Procesa_Traspaso = "NO"
					Exit Function
				End If

				' Each source row is mapped by position: destination field iPos takes source
				' column iPos-1. The source query must therefore list its columns in the same
				' order as the destination fields.
				For Each FilaO In RsOrigen.Tables(0).Rows
					contador += 1
					If MCodigoCfg <> "" Then
						Msg1.Text = MCodigoCfg & " Procesando registro " & contador & " de " &
						RsOrigen.Tables(0).Rows.Count
					Else
						Msg1.Text = MTablaDestFin & " Procesando registro " & contador & " de " &
						RsOrigen.Tables(0).Rows.Count
					End If
					Mensaje_Ayuda = ""
					iMensaje_Ayuda = 0
					Application.DoEvents()
					Rarena()
					QuitarNulos(FilaO)
					If Reana = True Then
						MAntesDestino = Cadena(RsDescripcion.Tables(0).Rows(0).Item("AORCFGTRA"))
					Else
						MAntesDestino = ""
					End If

					' Fila_Comun is the shared channel to Procesa_Acciones; the row is read back
					' afterwards, so the actions may change or replace it.
					If MAntesDestino <> "" Then
						Fila_Comun = FilaO
						Procesa_Acciones(MAntesDestino)
						FilaO = Fila_Comun
					End If

					FilaD = RsDestino.Tables(0).NewRow

					For iPos = 1 To UBound(MPalabras)

						' Numeric columns accept time text: the first colon becomes a comma and
						' later colons are removed, e.g. "07:45:00" becomes "07,4500" before
						' Valor. Text containing "P.M." adds 12 to the result.
						If FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString = "System.Decimal" Or
						   FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString = "System.Single" Or
						   FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString = "System.Double" Then
							MEn1 = FilaO(iPos - 1)
							MQue1 = UCase(MEn1)
							For i1 = 1 To Len(MEn1)
								If Mid(MEn1, i1, 1) = ":" Then
									MEn1 = Mid(MEn1, 1, i1 - 1) & "," & Replace(Mid(MEn1, i1 + 1, 20), ":", "")
									Exit For
								End If
							Next
							FilaD(MPalabras(iPos)) = Valor(MEn1)
							If InStr(MQue1, "P.M.") > 0 Then
								FilaD(MPalabras(iPos)) = FilaD(MPalabras(iPos)) + 12
							End If
						Else
							FilaD(MPalabras(iPos)) = FilaO(iPos - 1)
							' Outside SQL Server, double quotes become single quotes, and strings
							' longer than Lon_Campo are cut. A Lon_Campo of -1 skips the length
							' check.
							If Not SqlServer And Not FilaD(MPalabras(iPos)) Is DBNull.Value Then
								FilaD(MPalabras(iPos)) = Replace(FilaD(MPalabras(iPos)), """", "'")
								If FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString = "System.String" AndAlso Lon_Campo(MPalabras(iPos)) <> -1 Then
									If FilaD(MPalabras(iPos)) IsNot DBNull.Value AndAlso Len(FilaD(MPalabras(iPos))) > Lon_Campo(MPalabras(iPos)) Then
										MMensaje = "Se trunca el valor : " & MPalabras(iPos) & " -" & FilaD(MPalabras(iPos)) & "- de longitud " & Len(FilaD(MPalabras(iPos))) & vbCr & "- pasa a -"
										FilaD(MPalabras(iPos)) = Mid(FilaD(MPalabras(iPos)), 1, Lon_Campo(MPalabras(iPos)))
										MMensaje &= FilaD(MPalabras(iPos)) & "- de longitud " & Len(FilaD(MPalabras(iPos)))
										' Answering No adds the field to Campos_Avisados, which
										' stops further warnings for it; answering Yes keeps
										' warning.
										If InStr(Campos_Avisados, MPalabras(iPos)) = 0 Then
											If MsgBoxResult.Yes <> MsgBox(MMensaje & vbCr & "Pulse en No para que no avise de este truncamiento", MsgBoxStyle.YesNo) Then
												Campos_Avisados &= "," & MPalabras(iPos)
											End If
										End If
									End If
								End If
							End If
						End If
					Next

					If Reana Then
						MAntesDestino = Cadena(RsDescripcion.Tables(0).Rows(0).Item("ADECFGTRA"))
					Else
						MAntesDestino = ""
					End If

					If MAntesDestino <> "" Then
						Fila_Comun = FilaD
						Procesa_Acciones(MAntesDestino)
						FilaD = Fila_Comun
					End If

					QuitarNulos(FilaD)

					Graba(MTablaDestFin, FilaD, MGraba)

					' Article rows with a description column also go to Crea_Pal after being
					' saved.
					If MTablaDestFin = "ART" And FilaD.Table.Columns.IndexOf("DESART") <> -1 Then
						Crea_Pal(FilaD("CODART"), FilaD("DESART"))
					End If

				Next
				' SqlServer is restored before Conecta(Genera_Cnn), so the default connection is
				' rebuilt for the original setting. Then CONFIG.MDB is reconnected or the
				' connection reopened as the saved flags require.
				SqlServer = Sql_ServerAnterior
				Conecta(Genera_Cnn)
				Usa_Conexion = CnWms

				Conexion_Siempre_Config = Con_Config
				Siempre_Abierta = SiempreAbierta

				If SqlServer Then
					Conexion_Cierra()
				End If

				If Conexion_Siempre_Config Then
					Conecta(Genera_Cnn("CONFIG.MDB"))
				End If

				If Siempre_Abierta Then Conexion_Abre()

			End If

			' A SQL Server destination takes the same server and password normalization as the
			' source before its connection string is built.
			If InStr(MEn2, "SQLSERVER") > 0 Then
				MPalabras = Get_Campos(MEn2)
				If UBound(MPalabras) >= 5 Then
					MPalabras(2) = Servidor_Ok(MPalabras(2))
					If InStr(MPalabras(5), "##") > 0 Then
						MPalabras(5) = Des_Catalogo_Usuario_Password(MPalabras(3), MPalabras(5))
					End If
					MEn2 = MPalabras(1) & "|" & MPalabras(2) & "|" & MPalabras(3) & "|" & MPalabras(4) & "|" & MPalabras(5)
				End If
				Dim Cn_destino As String
				Cn_destino = Genera_Cnn(MEn2)
				CnWms = Usa_Conexion
				Usa_Conexion = False

				If Reana = True Then
					If Nada(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA"))) Then
						RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA") = "*"
					End If
					MsCampos = Quita_Especiales(Quita_Parentesis(Traduce_Campos(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA")))))
					RsDestino = Sel("SELECT " & MsCampos & " FROM " & MTablaDestFin & " WHERE 1=0",, Cn_destino)
				Else
					RsDestino = Sel("SELECT " & Quita_Especiales(Quita_Parentesis(Traduce_Campos(Cadena(MCamposDest)))) & " FROM " & MTablaDestFin & " WHERE 1=0",,
					Cn_destino)
				End If

				' If the destination's layout cannot be read, the function returns "NO" without
				' copying anything.
				If RsDestino.Tables.Count = 0 Then
					MsgBox("Servidor o datos destino incorrectos")
					Usa_Conexion = CnWms
					No_Carga_Ram = No_Carga_Ram_Anterior
					Procesa_Traspaso = "NO"
					Exit Function
				End If
				' RsDestino_Real holds every column of the real destination table; it is compared
				' with the local layout read earlier.
				RsDestino_Real = Sel("SELECT * FROM " & MTablaDestFin & " WHERE 1=0",, Cn_destino)
				RsDestino.Tables(0).TableName = MTablaDestFin

				Con_Config = Conexion_Siempre_Config
				CnWms = Usa_Conexion

				Dim CamposTablasVariasBusc As String

				SiempreAbierta = Siempre_Abierta

				Sql_ServerAnterior = SqlServer

				' The destination becomes the active connection for the row loop; the saved flags
				' are put back after the loop.
				SqlServer = True
				Siempre_Abierta = False
				Usa_Conexion = False
				Conecta(Cn_destino)
				CamposTablasVariasBusc = ""
				' Collects the local columns missing from the real destination as ",NAME," and
				' passes them to Graba. The list is filled only when the source was SQL Server,
				' because only then is the local layout read.
				If RsDestino_Busca_Campos IsNot Nothing AndAlso RsDestino_Busca_Campos.Tables.Count <> 0 Then
					For iPos = 0 To RsDestino_Busca_Campos.Tables(0).Columns.Count - 1
						If RsDestino_Real.Tables(0).Columns.IndexOf(RsDestino_Busca_Campos.Tables(0).Columns(iPos).ColumnName) = -1 Then
							CamposTablasVariasBusc &= "," & UCase(RsDestino_Busca_Campos.Tables(0).Columns(iPos).ColumnName) & ","
						End If
					Next
				End If

				If Reana = True Then
					MsCampos = Quita_Especiales(Quita_Parentesis(Traduce_Campos(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA")))))
				Else
					MsCampos = Quita_Especiales(Quita_Parentesis(MCamposDest))
				End If

				If MsCampos = "*" Then
					MQue1 = ""
					For iPos = 0 To RsDestino.Tables(0).Columns.Count - 1
						MQue1 = MQue1 & UCase(RsDestino.Tables(0).Columns(iPos).ColumnName) & ","
					Next
					MQue1 = Mid(MQue1, 1, Len(MQue1) - 1)
					MPalabras = Get_Campos_Coma(MQue1)
				Else
					MPalabras = Get_Campos_Coma(MsCampos)
				End If

				For iPos = 1 To UBound(MPalabras)
					MPalabras(iPos) = Trim(MPalabras(iPos))
				Next
				Dim contador As Integer
				contador = 0
				If RsOrigen.Tables.Count > 0 Then
					For Each FilaO In RsOrigen.Tables(0).Rows
						contador += 1
						If MCodigoCfg <> "" Then
							Msg1.Text = MCodigoCfg & " Procesando registro " & contador & " de " &
							RsOrigen.Tables(0).Rows.Count
						Else
							Msg1.Text = MTablaDestFin & " Procesando registro " & contador & " de " &
							RsOrigen.Tables(0).Rows.Count
						End If
						Mensaje_Ayuda = ""
						iMensaje_Ayuda = 0
						Application.DoEvents()
						If Not (Par("PORTA") = "S" And Ejecutando_Tarea) Then
							Rarena()
						End If
						QuitarNulos(FilaO)
						If Reana = True Then
							MAntesDestino = Cadena(RsDescripcion.Tables(0).Rows(0).Item("AORCFGTRA"))
						Else
							MAntesDestino = ""
						End If

						' The main connection is made active while Procesa_Acciones runs, then the
						' destination connection is made active again.
						If MAntesDestino <> "" Then
							Fila_Comun = FilaO
							Conecta(Genera_Cnn)
							Procesa_Acciones(MAntesDestino)
							Conecta(Cn_destino)
							FilaO = Fila_Comun
						End If


						FilaD = RsDestino.Tables(0).NewRow

						For iPos = 1 To UBound(MPalabras)
							' A field missing from the destination stops the whole transfer with
							' "NO". For CEN-TIE and TIE-CEN codes, a field missing from the source
							' does too.
							If FilaD.Table.Columns.IndexOf(MPalabras(iPos)) = -1 Then
								MsgBox("AVISO IMPORTANTE. El campo " & MPalabras(iPos) &
								   " no existe en el destino de los datos")
								Usa_Conexion = CnWms
								Siempre_Abierta = SiempreAbierta
								SqlServer = Sql_ServerAnterior
								Conexion_Siempre_Config = Con_Config
								Conecta(Genera_Cnn)
								Conexion_Abre()
								No_Carga_Ram = No_Carga_Ram_Anterior
								Procesa_Traspaso = "NO"
								Exit Function
							End If
							If FilaO.Table.Columns.IndexOf(MPalabras(iPos)) = -1 And
							(InStr(Codigo, "CEN-TIE") > 0 Or InStr(Codigo, "TIE-CEN") > 0) Then
								MsgBox("AVISO IMPORTANTE. El campo " & MPalabras(iPos) &
								   " no existe en el origen de los datos")
								Usa_Conexion = CnWms
								Siempre_Abierta = SiempreAbierta
								SqlServer = Sql_ServerAnterior
								Conexion_Siempre_Config = Con_Config
								Conecta(Genera_Cnn)
								Conexion_Abre()
								No_Carga_Ram = No_Carga_Ram_Anterior
								Procesa_Traspaso = "NO"
								Exit Function
							End If
							If FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString = "System.Decimal" Or
								FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString = "System.Single" Or
								FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString = "System.Double" Then
								MEn1 = FilaO(iPos - 1)
								MQue1 = UCase(MEn1)
								For i1 = 1 To Len(MEn1)
									If Mid(MEn1, i1, 1) = ":" Then
										MEn1 = Mid(MEn1, 1, i1 - 1) & "," & Replace(Mid(MEn1, i1 + 1, 20), ":", "")
										Exit For
									End If
								Next
								FilaD(MPalabras(iPos)) = Valor(MEn1)
								' For CEN-TIE-CAR in PORTA, rows with DOCCAR "ANT" get an IMPCAR
								' of zero.
								If MPalabras(iPos) = "IMPCAR" AndAlso (Par("PORTA") = "S" And MCodigoCfg = "CEN-TIE-CAR" And FilaD("DOCCAR") = "ANT") Then
									FilaD(MPalabras(iPos)) = 0
								End If
								If InStr(MQue1, "P.M.") > 0 Then
									FilaD(MPalabras(iPos)) = FilaD(MPalabras(iPos)) + 12
								End If
							Else
								' Byte[] columns are not copied. "#CONTADOR" becomes the row
								' number and "#CONTADOR1" becomes 1000000 plus it, e.g. row 3
								' gives 1000003. Values Nada treats as empty leave the new row's
								' column untouched.
								If FilaD.Table.Columns(MPalabras(iPos)).DataType.ToString <> "System.Byte[]" Then
									MQue = Cadena(FilaO(iPos - 1))
									If MQue = "#CONTADOR" Then
										FilaO(iPos - 1) = contador
									End If
									If MQue = "#CONTADOR1" Then
										FilaO(iPos - 1) = 1000000 + contador
									End If
									If Not Nada(FilaO(iPos - 1)) Then
										FilaD(MPalabras(iPos)) = FilaO(iPos - 1)
									End If
								End If
							End If
						Next

						If Par("PORTA") = "S" And Codigo = "CEN-TIE-DAC" Then
							FilaD("ALMDAC") = 0
						End If

						QuitarNulos(FilaD)

						' In PORTA CEN-TIE-CPC runs whose condition contains "FE-", rows for
						' client 9999 are marked ENVIADO with the current agent and user.
						If Codigo = "CEN-TIE-CPC" And InStr(Cond, "FE-") > 0 And Par("PORTA") = "S" And MTablaDestFin = "CPC" Then
							If FilaD("CLICPC") = 9999 Then
								FilaD("NRECPC") = "ENVIADO"
								FilaD("AGECPC") = Par("TIE")
								FilaD("EMPCPC") = Glo_Usu
							End If
						End If

						Graba(MTablaDestFin, FilaD, MGraba, , Ha_Grabado, , , , CamposTablasVariasBusc)

						' The after-destination actions run only when Graba reports through
						' Ha_Grabado that it saved the row.
						If Ha_Grabado Then
							If Reana Then
								MAntesDestino = Cadena(RsDescripcion.Tables(0).Rows(0).Item("ADECFGTRA"))
							Else
								MAntesDestino = ""
							End If

							If MAntesDestino <> "" Then
								Fila_Comun = FilaD
								Conecta(Genera_Cnn)
								Procesa_Acciones(MAntesDestino)
								Conecta(Cn_destino)
								FilaD = Fila_Comun
							End If
						End If

						If MTablaDestFin = "ART" AndAlso Not SqlServer Then
							Crea_Pal(FilaD("CODART"), FilaD("DESART"))
						End If
					Next
				End If
				Usa_Conexion = CnWms
				Siempre_Abierta = SiempreAbierta
				SqlServer = Sql_ServerAnterior
				Conexion_Siempre_Config = Con_Config
				Conecta(Genera_Cnn)
				Conexion_Abre()

			End If

			' An FTP destination writes the selected fields to a file with Envia_1_Fichero, then
			' uploads that file.
			If InStr(MEn2, "FTP|") > 0 Then
				' conecta con el fichero y lo envia al ftp 
				MPalabras = Get_Campos(MEn2)
				If Reana Then
					MsCampos = Quita_Especiales(Quita_Parentesis(Traduce_Campos(Cadena(RsDescripcion.Tables(0).Rows(0).Item("SA3CFGTRA")))))
				Else
					MsCampos = Quita_Especiales(Quita_Parentesis(Traduce_Campos(Cadena(MCamposDest))))
				End If
				Envia_1_Fichero(MTablaOri, MsCampos, Cond, MTablaDestFin, IdPantalla)
				Envia_1_Fichero_ftp(MTablaDestFin, "ftp.transfer.example", "usuario@transfer.example", "<FTP_PASSWORD>", "/html/ficheros/zclientes", FuncionOk, "")
				' FuncionOk takes Envia_1_Fichero_ftp's error flag: True when the upload failed.
				If FuncionOk Then Procesa_Traspaso = "NO"
			End If

		End If

		No_Carga_Ram = No_Carga_Ram_Anterior

		Depura_Fic = Depura_Fic_Anterior

		' MAccionesFinal runs once after the transfer, only on paths that reach this point.
		If Not Nada(MAccionesFinal) Then
			Procesa_Acciones(MAccionesFinal)
		End If

		' Fila_Comun is cleared so later Procesa_Acciones calls do not see this transfer's last
		' row.
		Fila_Comun = Nothing

		RsOrigen = Nothing
		RsDestino = Nothing
		RsDescripcion = Nothing

		Msg1.Text = MCodigoCfg & " "
		Mensaje_Ayuda = ""
		iMensaje_Ayuda = 0
		Application.DoEvents()

		Rnormal()

		' "SI" is returned only here unless a failed FTP upload set "NO", and every early exit returns "NO".
		If Procesa_Traspaso <> "NO" Then Procesa_Traspaso = "SI"

	End Function


End Class
