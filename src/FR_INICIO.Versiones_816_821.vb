' Upgrades the database schema one version step at a time, from 816 through 821. Each step is a
' public method that reads the current version from MiVersion and raises it by one. Every step
' follows the same sequence: derive the next version string, store an X-prefixed copy of the
' current version in VERSION, log and show progress on the Abriendo label, issue its ALTER or
' CREATE statements through Sql and Arregla_Sql, then save the new version to MiVersion and
' VERSION. A step only adds one to whatever MiVersion holds, so the steps must run in ascending
' order, each once, starting from the version in its name.
Partial Public Class FR_INICIO
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Adds six columns to ETIEAN: NOMPAIORI, ALM, PUERTOARA, ZONPESARA, PRESENARA and OBTENARA.
	''' </summary>
	Public Sub Version_820_821()

		Dim k As Integer
		Dim NuevaV As String

		' Characters 3 to 5 of MiVersion hold the step number and the first two are kept
		' unchanged. For example, "12820" gives "820", so k is 821 and NuevaV is "12821". If Val
		' finds no digits, it returns 0 and NuevaV ends in "001".
		k = Val(Mid$(MiVersion, 3, 3)) + 1
		NuevaV = Mid$(MiVersion, 1, 2) & Format(k, "000")

		' While the step runs, VERSION holds the old version with an X in front. The plain new
		' version replaces it only at the end, so a step that stops partway leaves the X-prefixed
		' value behind.
		Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
		Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & " " & Datos.Datos_Catalogo_Usuario(), False)
		Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & ". Espere..."
		' The wait cursor and DoEvents let the label and cursor repaint before the schema
		' statements run.
		Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		System.Windows.Forms.Application.DoEvents()

		' When Iniciando7 is set, a failing ALTER, such as one adding a column that already
		' exists, is skipped and the step still reaches its end. Otherwise no handler is
		' installed, so a raised error leaves the method before MiVersion and VERSION are
		' advanced.
		If Iniciando7 Then
			On Error Resume Next 'fallarán los que ya tengan
		End If

		Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD NOMPAIORI VARCHAR(50)"), "", False, True)
		Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD ALM INTEGER"), "", False, True)
		Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD PUERTOARA VARCHAR(30)"), "", False, True)
		Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD ZONPESARA VARCHAR(30)"), "", False, True)
		Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD PRESENARA VARCHAR(30)"), "", False, True)
		Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD OBTENARA VARCHAR(30)"), "", False, True)

		' MiVersion is updated in memory before the database row is written. The next step method
		' in the chain then computes its own target from this value.
		MiVersion = NuevaV

		' Writing NuevaV without the X prefix marks the step as completed in the database.
		Sql("UPDATE VERSION SET VER = '" & NuevaV & "'", "", False, True)
		Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
		System.Windows.Forms.Application.DoEvents()

	End Sub

	''' <summary>
	''' Adds three columns to CAC: TOOCAC as DECIMAL, FEOCAC as DATE and NUOCAC as INT. It follows
	''' the same mark, alter and save sequence as the other steps.
	''' </summary>
	Public Sub Version_819_820()

		Dim k As Integer
		Dim NuevaV As String

		' As in the other steps, a MiVersion of "12819" gives k = 820 and NuevaV = "12820".
		k = Val(Mid$(MiVersion, 3, 3)) + 1
		NuevaV = Mid$(MiVersion, 1, 2) & Format(k, "000")

		Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
		Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & " " & Datos.Datos_Catalogo_Usuario(), False)
		Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & ". Espere..."
		Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		System.Windows.Forms.Application.DoEvents()

		' Errors are skipped only under Iniciando7, so adding a column that already exists is
		' tolerated only in that mode.
		If Iniciando7 Then
			On Error Resume Next 'fallarán los que ya tengan
		End If

		Dim SQ As String

		SQ = "ALTER TABLE CAC ADD TOOCAC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE CAC ADD FEOCAC DATE"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE CAC ADD NUOCAC INT"
		Sql(Arregla_Sql(SQ), "", False, True)

		' The in-memory version must advance so that Version_820_821 starts from 820.
		MiVersion = NuevaV

		Sql("UPDATE VERSION SET VER = '" & NuevaV & "'", "", False, True)
		Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
		System.Windows.Forms.Application.DoEvents()

	End Sub

	''' <summary>
	''' This is the largest step. It adds six code and description column pairs to DESCO, one column
	''' to CLR, and twenty DECIMAL columns each to DDCTC and MODE. It then creates DIEMODE, gives it
	''' a key over its three NOT NULL columns, and adds a description column, a DECIMAL PREDIEMODE
	''' and twenty more DECIMAL columns.
	''' </summary>
	Public Sub Version_818_819()

		Dim k As Integer
		Dim NuevaV As String

		k = Val(Mid$(MiVersion, 3, 3)) + 1
		NuevaV = Mid$(MiVersion, 1, 2) & Format(k, "000")

		Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
		Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & " " & Datos.Datos_Catalogo_Usuario(), False)
		Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & ". Espere..."
		Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		System.Windows.Forms.Application.DoEvents()

		If Iniciando7 Then
			On Error Resume Next 'fallarán los que ya tengan
		End If

		Dim SQ As String

		' The DESCO columns come in numbered pairs 0 to 5: FCnDESCO as CHAR(4) and FDnDESCO as
		' VARCHAR(25).
		SQ = "ALTER TABLE DESCO ADD FC0DESCO CHAR(4)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FD0DESCO VARCHAR(25)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FC1DESCO CHAR(4)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FD1DESCO VARCHAR(25)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FC2DESCO CHAR(4)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FD2DESCO VARCHAR(25)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FC3DESCO CHAR(4)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FD3DESCO VARCHAR(25)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FC4DESCO CHAR(4)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FD4DESCO VARCHAR(25)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FC5DESCO CHAR(4)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DESCO ADD FD5DESCO VARCHAR(25)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE CLR ADD CPRCLR VARCHAR(25)"
		Sql(Arregla_Sql(SQ), "", False, True)

		' P01 to P20 are added to DDCTC here and then to MODE below, with the same names apart
		' from the table suffix.
		SQ = "ALTER TABLE DDCTC ADD P01DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P02DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P03DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P04DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P05DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P06DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P07DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P08DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P09DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P10DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P11DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P12DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P13DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P14DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P15DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P16DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P17DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P18DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P19DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DDCTC ADD P20DDCTC DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P01MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P02MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P03MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P04MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P05MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P06MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P07MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P08MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P09MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P10MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P11MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P12MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P13MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P14MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P15MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P16MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P17MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P18MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P19MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE MODE ADD P20MODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		' Only the three key columns and OBSDIEMODE are in the CREATE. The key columns are NOT
		' NULL so that the primary key or unique index that follows can be built on them.
		SQ = "CREATE TABLE DIEMODE ( CLIDIEMODE INTEGER NOT NULL ,  DIEDIEMODE INTEGER NOT NULL ,  MODDIEMODE VARCHAR(15) NOT NULL, OBSDIEMODE VARCHAR(100) ) "
		Sql(Arregla_Sql(SQ), "", False, True)

		' These key statements bypass Arregla_Sql and are written per engine. With SqlServer, a
		' clustered primary key named I_DIEMODE is added WITH NOCHECK. On the other path, a unique
		' index of the same name is created over the same three columns. Either way, the key must
		' come after the CREATE TABLE.
		If SqlServer Then
			Sql("ALTER TABLE [DIEMODE] WITH NOCHECK ADD CONSTRAINT [I_DIEMODE] PRIMARY KEY CLUSTERED ([CLIDIEMODE],[DIEDIEMODE],[MODDIEMODE]) ON [PRIMARY]", "", False, True)
		Else
			Sql("CREATE UNIQUE INDEX [I_DIEMODE] ON [DIEMODE]([CLIDIEMODE],[DIEDIEMODE],[MODDIEMODE])", "", False, True)
		End If

		' The remaining DIEMODE columns are added one ALTER at a time, after the table and its key
		' exist.
		SQ = "ALTER TABLE DIEMODE ADD DESDIEMODE VARCHAR(65)"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD PREDIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		' P01DIEMODE to P20DIEMODE use the same numbering as the DDCTC and MODE columns added
		' above.
		SQ = "ALTER TABLE DIEMODE ADD P01DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P02DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P03DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P04DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P05DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P06DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P07DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P08DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P09DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P10DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P11DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P12DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P13DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P14DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P15DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P16DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P17DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P18DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P19DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		SQ = "ALTER TABLE DIEMODE ADD P20DIEMODE DECIMAL"
		Sql(Arregla_Sql(SQ), "", False, True)

		MiVersion = NuevaV

		' The plain version is saved only after all the DESCO, CLR, DDCTC, MODE and DIEMODE
		' statements have been issued.
		Sql("UPDATE VERSION SET VER = '" & NuevaV & "'", "", False, True)
		Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
		System.Windows.Forms.Application.DoEvents()

	End Sub

	''' <summary>
	''' Adds PERPOB as CHAR(1) and HORPOB as DECIMAL to POB.
	''' </summary>
	Public Sub Version_817_818()

		Dim k As Integer
		Dim NuevaV As String

		k = Val(Mid$(MiVersion, 3, 3)) + 1
		NuevaV = Mid$(MiVersion, 1, 2) & Format(k, "000")

		Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
		Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & " " & Datos.Datos_Catalogo_Usuario(), False)
		Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & ". Espere..."
		Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		System.Windows.Forms.Application.DoEvents()

		' Under Iniciando7, one of the two columns can already exist without stopping the second
		' ALTER or the version update.
		If Iniciando7 Then
			On Error Resume Next 'fallarán los que ya tengan
		End If

		Sql(Arregla_Sql("ALTER TABLE POB ADD PERPOB CHAR(1)"), "", False, True)
		Sql(Arregla_Sql("ALTER TABLE POB ADD HORPOB DECIMAL"), "", False, True)

		' The in-memory version advances first, so Version_818_819 computes 819 from it.
		MiVersion = NuevaV

		Sql("UPDATE VERSION SET VER = '" & NuevaV & "'", "", False, True)
		Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
		System.Windows.Forms.Application.DoEvents()

	End Sub

	''' <summary>
	''' First step of the chain: adds RSIDDRR as VARCHAR(20) and SEXDRR as CHAR(1) to DRR.
	''' </summary>
	Public Sub Version_816_817()

		Dim k As Integer
		Dim NuevaV As String

		' The method does not check that MiVersion ends in 816. If it is called with any other
		' version, it still raises that version by one and applies the DRR columns.
		k = Val(Mid$(MiVersion, 3, 3)) + 1
		NuevaV = Mid$(MiVersion, 1, 2) & Format(k, "000")

		Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
		Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & " " & Datos.Datos_Catalogo_Usuario(), False)
		Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NuevaV & ". Espere..."
		Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		System.Windows.Forms.Application.DoEvents()

		' The trailing comment means that statements will fail on databases that already have the
		' columns. Resume Next lets the step continue past those failures only when Iniciando7 is
		' set.
		If Iniciando7 Then
			On Error Resume Next 'fallarán los que ya tengan
		End If

		Sql(Arregla_Sql("ALTER TABLE DRR ADD RSIDDRR VARCHAR(20)"), "", False, True)
		Sql(Arregla_Sql("ALTER TABLE DRR ADD SEXDRR CHAR(1)"), "", False, True)

		' Advancing MiVersion here lets Version_817_818 run next from 817.
		MiVersion = NuevaV

		Sql("UPDATE VERSION SET VER = '" & NuevaV & "'", "", False, True)
		Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
		System.Windows.Forms.Application.DoEvents()

	End Sub

End Class
