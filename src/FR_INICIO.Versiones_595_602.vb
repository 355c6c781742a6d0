' Upgrades the database schema one version at a time, with each Sub advancing the stored version
' by one. Every step follows the same pattern. It derives the next version from MiVersion, writes
' the current version back with an X in front, logs and shows progress on Abriendo, and runs its
' DDL or data statements through Sql. It then sets MiVersion and stores the new version.
' Statements branch on SqlServer where the two engines need different syntax or types. Each step
' reads MiVersion as the previous step left it, and later steps touch objects created by earlier
' ones, such as table NOM, so they apply in ascending order.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region " SUB-RUTINAS "


    ''' <summary>
    ''' Moves 601 to 602. It creates table IMA with a unique key on CODIMA and adds VARCHAR(10)
    ''' columns to CRC, to CPC (two columns) and to CAC.
    ''' </summary>
    Sub Version_601_602()
        Dim MiNuevaVersion As String, Registro As String
        Dim InversiOn As Integer
        '--------------------------------------------------------
        ' Añade el campo CETCPC Varchar(10)       01/07/2024
        ' Añade el campo CETCAC Varchar(10)       03/07/2024
        ' Añade el campo CETCRC Varchar(10)       03/07/2024
        ' Crea tabla de imágenes modificadas        05/07/2024
        '--------------------------------------------------------
        InversiOn = Val(Mid(MiVersion, 3, 3)) + 1
        ' Characters 3 to 5 hold the three-digit step number, and the first two are kept as they
        ' are. For MiVersion "05601", Val("601") + 1 = 602 and the result is "05" & "602" =
        ' "05602". Format pads with zeros, so 9 becomes "009". A step of 999 would give "1000" and
        ' lengthen the string.
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(InversiOn, "000")
        ' Stores the old version with an X in front before any change. If the step stops before
        ' the final UPDATE, the table holds this marked value instead of a plain version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        ' Sets the wait cursor and lets the form repaint, so the progress text is visible while
        ' the statements run on the UI thread.
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        ' Only while Iniciando7 is set, an error raised by a later statement is ignored and
        ' execution goes on to the next line. An ALTER that fails, for instance because the column
        ' already exists, then does not stop the step, and the final version update still runs.
        ' Otherwise an error leaves the Sub early with the X-marked version stored.
        If Iniciando7 Then On Error Resume Next

        ' MEMO and IMAGE are written as they are, and the statement goes through Arregla_Sql, as
        ' do the ALTER statements below. The key statements that follow are sent unchanged, each
        ' branch written in its own engine's syntax.
        Registro = "CREATE TABLE IMA ( CODIMA INTEGER NOT NULL , " & vbCrLf
        Registro = Registro & " FICIMA VARCHAR(6) NOT NULL , " & vbCrLf
        Registro = Registro & " CLVIMA VARCHAR(25) NOT NULL , " & vbCrLf
        Registro = Registro & " IMAIMA IMAGE , " & vbCrLf
        Registro = Registro & " TXTIMA MEMO )"
        Sql(Arregla_Sql(Registro), "", False, True)
        ' SQL Server gets a clustered primary key named I_IMA, and the other engine gets a unique
        ' index with the same name. In both cases CODIMA values cannot repeat.
        If SqlServer Then
            Registro = "ALTER TABLE [IMA] WITH NOCHECK ADD " & vbCrLf
            Registro = Registro & "CONSTRAINT [I_IMA] PRIMARY KEY  CLUSTERED " & vbCrLf
            Registro = Registro & "( " & vbCrLf
            Registro = Registro & "[CODIMA] " & vbCrLf
            Registro = Registro & ")  ON [PRIMARY] "
            Sql(Registro, "", False, True)
        Else
            Registro = "CREATE UNIQUE INDEX [I_IMA] ON [IMA]([CODIMA])"
            Sql(Registro, "", False, True)
        End If

        Registro = "ALTER TABLE CRC ADD CETCRC VARCHAR(10)"
        Sql(Arregla_Sql(Registro), "", False, True)

        Registro = "ALTER TABLE CPC ADD CETCPC VARCHAR(10)"
        Sql(Arregla_Sql(Registro), "", False, True)

        ' CETCAC is added to CPC here and to CAC below. Each ALTER is a separate call, so under
        ' Resume Next one failing statement does not block the others.
        Registro = "ALTER TABLE CPC ADD CETCAC VARCHAR(10)"
        Sql(Arregla_Sql(Registro), "", False, True)

        Registro = "ALTER TABLE CAC ADD CETCAC VARCHAR(10)"
        Sql(Arregla_Sql(Registro), "", False, True)

        ' MiVersion changes before the UPDATE, so a step run after this one derives its number
        ' from the new value and not from the old one.
        MiVersion = MiNuevaVersion
        ' Replaces the X-marked value. With Resume Next active, this line runs even if statements
        ' above failed.
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Moves 600 to 601. It changes VOLETI to DECIMAL, adds article, family and subfamily columns,
    ''' adds the CLIFAC columns on customer documents and adds IN6NOM on NOM. On SQL Server it also
    ''' fills the new CLIFAC columns from CLI.
    ''' </summary>
    Sub Version_600_601()
        Dim MiNuevaVersion As String, Registro As String
        Dim InversiOn As Integer
        '--------------------------------------------------------
        ' Modifica el campo VOLETI de la tabla ETI
        ' Afinar NOM y tablas que la usan para calculos
        ' Campo CADART para búsqueda avanzada
        '--------------------------------------------------------
        InversiOn = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(InversiOn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE ETI ALTER COLUMN VOLETI DECIMAL"), "", False, True)
        If SqlServer Then
            ' On SQL Server the ARA, ART and FAM columns are added only when
            ' Se_Sustituye_Tabla("ART") returns something other than True. When it returns True
            ' the Then branch is empty and those columns are left out.
            If Se_Sustituye_Tabla("ART") = True Then
            Else
                Registro = "ALTER TABLE ARA ADD DENARA DECIMAL"
                Sql(Arregla_Sql(Registro), "", False, True)
                Registro = "ALTER TABLE ARA ADD PEHARA DECIMAL"
                Sql(Arregla_Sql(Registro), "", False, True)
                Registro = "ALTER TABLE ART ADD DENUNMART DECIMAL"
                Sql(Arregla_Sql(Registro), "", False, True)
                ' On SQL Server CADART gets DEFAULT 0, whereas the other engine's branch below
                ' adds it with no default.
                Registro = "ALTER TABLE ART ADD CADART INTEGER DEFAULT 0"
                Sql(Arregla_Sql(Registro), "", False, True)
                Registro = "ALTER TABLE FAM ADD ISNFAM CHAR(1)"
                Sql(Arregla_Sql(Registro), "", False, True)
                Registro = "ALTER TABLE FAM ADD DTECFAM MEMO"
                Sql(Arregla_Sql(Registro), "", False, True)
                If SqlServer Then
                    Registro = "ALTER TABLE FAM ADD IMAFAM IMAGE"
                    Sql(Arregla_Sql(Registro), "", False, True)
                Else
                    Registro = "ALTER TABLE FAM ADD IMAFAM OLEOBJECT"
                    Sql(Arregla_Sql(Registro), "", False, True)
                End If
            End If
        Else
            ' Engines other than SQL Server add the same set of columns with no Se_Sustituye_Tabla
            ' check.
            Registro = "ALTER TABLE ARA ADD DENARA DECIMAL"
            Sql(Arregla_Sql(Registro), "", False, True)
            Registro = "ALTER TABLE ARA ADD PEHARA DECIMAL"
            Sql(Arregla_Sql(Registro), "", False, True)
            Registro = "ALTER TABLE ART ADD DENUNMART DECIMAL"
            Sql(Arregla_Sql(Registro), "", False, True)
            Registro = "ALTER TABLE ART ADD CADART INTEGER"
            Sql(Arregla_Sql(Registro), "", False, True)
            Registro = "ALTER TABLE FAM ADD ISNFAM CHAR(1)"
            Sql(Arregla_Sql(Registro), "", False, True)
            Registro = "ALTER TABLE FAM ADD DTECFAM MEMO"
            Sql(Arregla_Sql(Registro), "", False, True)
            If SqlServer Then
                Registro = "ALTER TABLE FAM ADD IMAFAM IMAGE"
                Sql(Arregla_Sql(Registro), "", False, True)
            Else
                Registro = "ALTER TABLE FAM ADD IMAFAM OLEOBJECT"
                Sql(Arregla_Sql(Registro), "", False, True)
            End If
        End If
        '--------------------------------------------------------
        ' Añade en los documentos de clientes un campo CLIFACC
        '--------------------------------------------------------
        Registro = "ALTER TABLE CRC ADD CLIFACCRC INTEGER"
        ' Each of the three customer document tables gets its own CLIFAC column, filled on SQL
        ' Server further down.
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE CPC ADD CLIFACCPC INTEGER"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE CAC ADD CLIFACCAC INTEGER"
        Sql(Arregla_Sql(Registro), "", False, True)
        '--------------------------------------------------------
        ' Añade el campo IN6NOM en nomina
        '--------------------------------------------------------
        If SqlServer Then
            ' NOT NULL DEFAULT 0 gives existing rows 0. The other engine adds IN6NOM as a nullable
            ' column, and PREWDPE on WDPE is added only on SQL Server. NOM must already exist, and
            ' Version_598_599 creates it.
            Registro = "ALTER TABLE NOM ADD IN6NOM DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Registro), "", False, True)
            Registro = "ALTER TABLE WDPE ADD PREWDPE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Registro), "", False, True)
        Else
            Registro = "ALTER TABLE NOM ADD IN6NOM DECIMAL"
            Sql(Arregla_Sql(Registro), "", False, True)
        End If
        '--------------------------------------------------------
        ' Subfamilias como familias
        '--------------------------------------------------------
        Registro = "ALTER TABLE SUB ADD DTECSUB MEMO"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE SUB ADD ISNSUB CHAR(1)"
        Sql(Arregla_Sql(Registro), "", False, True)
        ' The picture column uses IMAGE on SQL Server and OLEOBJECT otherwise, the same split used
        ' for IMAFAM.
        If SqlServer Then
            Registro = "ALTER TABLE SUB ADD IMASUB IMAGE"
            Sql(Arregla_Sql(Registro), "", False, True)
        Else
            Registro = "ALTER TABLE SUB ADD IMASUB OLEOBJECT"
            Sql(Arregla_Sql(Registro), "", False, True)
        End If
        ' Copies each customer's CLIFACCLI into its documents with UPDATE ... FROM and a join,
        ' which is SQL Server syntax, so this runs only there and is sent without Arregla_Sql.
        ' Documents whose state column is 'X' are skipped, and so are customers whose CLIFACCLI is
        ' null or 0. For example, a CRC row with CLICRC 12 takes CLIFACCLI 40 from the CLI row
        ' with CODCLI 12, while CLIFACCLI 0 leaves the new column untouched.
        If SqlServer Then
            '--------------------------------------------------------
            ' Actualiza el campo CLIFACC en los documentos
            '--------------------------------------------------------
            Registro = "UPDATE CRC SET CLIFACCRC = CLIFACCLI FROM CRC INNER JOIN CLI ON CLICRC = CODCLI WHERE ESTCRC <> 'X' AND ISNULL(CLIFACCLI,0) <> 0"
            Sql(Registro, "", False, True)
            Registro = "UPDATE CPC SET CLIFACCPC = CLIFACCLI FROM CPC INNER JOIN CLI ON CLICPC = CODCLI WHERE ESTCPC <> 'X' AND ISNULL(CLIFACCLI,0) <> 0"
            Sql(Registro, "", False, True)
            Registro = "UPDATE CAC SET CLIFACCAC = CLIFACCLI FROM CAC INNER JOIN CLI ON CLICAC = CODCLI WHERE ESTCAC <> 'X' AND ISNULL(CLIFACCLI,0) <> 0"
            Sql(Registro, "", False, True)
        End If

        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Moves 599 to 600. It adds POROPECC to OPECC and an OPE column to each of CRP, CPP and CFP.
    ''' </summary>
    Sub Version_599_600()
        Dim MiNuevaVersion As String, Registro As String
        Dim InversiOn As Integer
        '--------------------------------------------------------
        ' Incluye en OPECC el campo POROPECC y en los documentos de compra el campo OPE
        '--------------------------------------------------------
        InversiOn = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(InversiOn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' On SQL Server existing OPECC rows receive 100 through the default. The other engine
            ' adds a nullable column and sets no value.
            Registro = "ALTER TABLE OPECC ADD POROPECC DECIMAL NOT NULL DEFAULT 100"
            Sql(Arregla_Sql(Registro), "", False, True)
        Else
            Registro = "ALTER TABLE OPECC ADD POROPECC DECIMAL"
            Sql(Arregla_Sql(Registro), "", False, True)
        End If
        Registro = "ALTER TABLE CRP ADD OPECRP INTEGER"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE CPP ADD OPECPP INTEGER"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE CFP ADD OPECFP INTEGER"
        Sql(Arregla_Sql(Registro), "", False, True)
        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Moves 598 to 599 by creating NOM, which Version_600_601 later extends with IN6NOM.
    ''' </summary>
    Sub Version_598_599()
        Dim MiNuevaVersion As String, Registro As String
        Dim InversiOn As Integer
        '--------------------------------------------------------
        ' Creada tabla de nóminas, simulación de cálculo de la nomina
        ' a partir de los criterios de cada persona en ANONOM
        '--------------------------------------------------------
        InversiOn = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(InversiOn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        '--------------------------------------------------------
        ' Creada tabla de cálculos de nomina
        '--------------------------------------------------------
        Registro = "CREATE TABLE NOM ( ANONOM INTEGER NOT NULL ,  MESNOM INTEGER NOT NULL ,  OPENOM INTEGER NOT NULL ,  IN1NOM DECIMAL NOT NULL ,  IN2NOM DECIMAL NOT NULL ,  IN3NOM DECIMAL NOT NULL ,  IN4NOM DECIMAL NOT NULL ,  PTSNOM DECIMAL NOT NULL ,  TXTNOM MEMO )"
        ' Every numeric column is NOT NULL, so rows must supply all of them, and only TXTNOM may
        ' be left empty.
        Sql(Arregla_Sql(Registro), "", False, True)
        ' The key is composite: each ANONOM, MESNOM and OPENOM combination, such as (1, 3, 15),
        ' may appear only once. SQL Server gets a clustered primary key and the other engine a
        ' unique index, both named I_NOM.
        If SqlServer Then
            Registro = "ALTER TABLE [NOM] WITH NOCHECK ADD " & vbCrLf
            Registro = Registro & "CONSTRAINT [I_NOM] PRIMARY KEY  CLUSTERED " & vbCrLf
            Registro = Registro & "( " & vbCrLf
            Registro = Registro & "[ANONOM], [MESNOM], [OPENOM] " & vbCrLf
            Registro = Registro & ")  ON [PRIMARY] "
            Sql(Registro, "", False, True)
        Else
            Registro = "CREATE UNIQUE INDEX [I_NOM] ON [NOM]([ANONOM],[MESNOM],[OPENOM])"
            Sql(Registro, "", False, True)
        End If
        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Moves 597 to 598 by adding ten CHAR(4) columns, C11MODE to C20MODE, to MODE. There is one
    ''' statement per column, so under Resume Next a single column that already exists does not stop
    ''' the rest.
    ''' </summary>
    Sub Version_597_598()
        Dim MiNuevaVersion As String, Registro As String
        Dim InversiOn As Integer
        '--------------------------------------------------------
        ' Amplia en la tabla de Modelos los campos libres C11 a C20 para sujeto / No operación
        '--------------------------------------------------------
        InversiOn = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(InversiOn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Registro = "ALTER TABLE MODE ADD C11MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C12MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C13MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C14MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C15MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C16MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C17MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C18MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C19MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE MODE ADD C20MODE CHAR(4)"
        Sql(Arregla_Sql(Registro), "", False, True)

        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 596 to 597. It adds ENVTALFPA to FPA and the EMSONCFC, EMFECCFC and EMUSUCFC columns
    ''' to CFC.
    ''' </summary>
    Sub Version_596_597()
        Dim MiNuevaVersion As String, Registro As String
        Dim InversiOn As Integer
        '--------------------------------------------------------
        ' Envio de tal aparatos de autofactura a PENDATA         01/06/2023
        '--------------------------------------------------------
        InversiOn = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(InversiOn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        '--------------------------------------------------------
        ' Pasar Autofacturas a PENDATA
        '--------------------------------------------------------
        If SqlServer Then
            ' On SQL Server existing FPA rows get 'N' through the default. On the other engine the
            ' new column starts as null.
            Registro = "ALTER TABLE FPA ADD ENVTALFPA CHAR(1) NOT NULL DEFAULT 'N'"
            Sql(Arregla_Sql(Registro), "", False, True)
        Else
            Registro = "ALTER TABLE FPA ADD ENVTALFPA CHAR(1)"
            Sql(Arregla_Sql(Registro), "", False, True)
        End If
        '--------------------------------------------------------
        Registro = "ALTER TABLE CFC ADD EMSONCFC CHAR(1)"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE CFC ADD EMFECCFC DATETIME"
        Sql(Arregla_Sql(Registro), "", False, True)
        Registro = "ALTER TABLE CFC ADD EMUSUCFC CHAR(10)"
        Sql(Arregla_Sql(Registro), "", False, True)

        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Moves 595 to 596 with no schema statements. It runs only the shared opening and closing
    ''' steps, so the stored version passes through the X-marked value and ends at the next number.
    ''' </summary>
    Sub Version_595_596()
        Dim MiNuevaVersion As String
        Dim InversiOn As Integer
        InversiOn = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(InversiOn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next


        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

#End Region

End Class
