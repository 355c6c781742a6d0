' Brings the database schema forward one numbered step at a time, with one method per step from
' 883 to 893 on the FR_INICIO form. Each method derives the next version from the shared MiVersion
' string, stamps the VERSION table with an X-prefixed marker of the old version, reports progress
' through the Abriendo label and Depura, runs its schema statements, then advances MiVersion and
' writes the bare new version. Each step simply increments whatever MiVersion holds, so the steps
' must run in ascending order, each once, starting from the one whose source number matches the
' stored version. When Iniciando7 is set, failing schema statements are skipped instead of
' aborting the step.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports System.ServiceProcess
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Actualizacion de versiones (Solo nos puede llegar con un click)"
    ''' <summary>
    ''' Last step in the chain: adds a one-character IMACATART column to ART. Like every step here,
    ''' it does not check MiVersion against the number in its name, so the new number is whatever
    ''' follows the current one.
    ''' </summary>
    Public Sub Version_892_893()
        Dim nuevaversion As String
        Dim r As Integer
        ' The version string is read as a two-character prefix followed by a three-digit counter
        ' in positions 3 to 5. For AB892, Mid gives 892, r becomes 893 and nuevaversion becomes
        ' AB893. Val returns 0 for non-digits, which gives 001, and Format keeps leading zeros, so
        ' 099 becomes 100; a counter of 999 would yield four digits.
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        ' VER is stamped with X plus the old version before any schema change. The bare new value
        ' is only written at the end, so a step that stops partway leaves this marker in the
        ' table.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        ' DoEvents lets the form repaint the label and cursor before the blocking statements below
        ' run.
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()


        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' On Error Resume Next takes effect only from here on, after the marker update, and only
        ' when Iniciando7 is set. Otherwise a failing statement leaves the step with the X marker
        ' still stored.
        Sql(Arregla_Sql("ALTER TABLE ART ADD IMACATART CHAR(1)"))

        ' MiVersion is advanced in memory before the database row, so the next step in the chain
        ' computes its number from this step's result.
        MiVersion = nuevaversion
        ' Replacing the X-prefixed marker with the bare new version is what records the step as
        ' finished.
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds CODARTPOR, DESARTPOR, ARTSPOR and CADAPOR to POR after removing every row from it.
    ''' </summary>
    Public Sub Version_891_892()
        Dim nuevaversion As String
        Dim r As Integer
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' Every POR row is deleted before the columns are added, so the table holds no rows when
        ' CODARTPOR arrives as NOT NULL with an empty-string default. Any data in POR is lost by
        ' this step.
        Sql(Arregla_Sql("DELETE FROM POR WHERE 1=1"))
        Sql(Arregla_Sql("ALTER TABLE POR ADD CODARTPOR VARCHAR(15) NOT NULL DEFAULT ''"))
        Sql(Arregla_Sql("ALTER TABLE POR ADD DESARTPOR VARCHAR(65)"))
        Sql(Arregla_Sql("ALTER TABLE POR ADD ARTSPOR VARCHAR(300)"))
        Sql(Arregla_Sql("ALTER TABLE POR ADD CADAPOR DECIMAL"))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Single-statement step that adds the integer ALMDES column to DES. The version bookkeeping
    ''' around it is the same as in the other steps.
    ''' </summary>
    Public Sub Version_890_891()
        Dim nuevaversion As String
        Dim r As Integer
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE DES ADD ALMDES INTEGER "))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_889_890()
        Dim nuevaversion As String
        Dim r As Integer
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' Two date columns go to CLMODE in separate statements. With Iniciando7 set, a failure of
        ' the first does not stop the second.
        Sql(Arregla_Sql("ALTER TABLE CLMODE ADD FEICLMODE DATE"))
        Sql(Arregla_Sql("ALTER TABLE CLMODE ADD FEFCLMODE DATE"))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_888_889()
        Dim nuevaversion As String
        Dim r As Integer
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' DIXDRR, DIYDRR and DIZDRR are each added in their own statement, so under Resume Next
        ' one failing still lets the others run.
        Sql(Arregla_Sql("ALTER TABLE DRR ADD DIXDRR DECIMAL"))
        Sql(Arregla_Sql("ALTER TABLE DRR ADD DIYDRR DECIMAL"))
        Sql(Arregla_Sql("ALTER TABLE DRR ADD DIZDRR DECIMAL"))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_887_888()
        Dim nuevaversion As String
        Dim r As Integer
        Dim cadena As String
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' The previous step set this column to CHAR(5); run in order, the two steps leave DECCAS
        ' as CHAR(6). cadena only holds the statement text before it goes through Arregla_Sql.
        cadena = "ALTER TABLE CAS ALTER COLUMN DECCAS CHAR(6)"
        Sql(Arregla_Sql(cadena))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_886_887()
        Dim nuevaversion As String
        Dim r As Integer
        Dim cadena As String
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' ALTER COLUMN changes an existing column, so DECCAS must already exist in CAS. If it does
        ' not, the statement fails and is skipped only when Iniciando7 is set.
        cadena = "ALTER TABLE CAS ALTER COLUMN DECCAS CHAR(5)"
        Sql(Arregla_Sql(cadena))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Reshapes ARC by dropping twelve columns and then adding OBSARC back as TEXT.
    ''' </summary>
    Public Sub Version_885_886()
        Dim nuevaversion As String
        Dim r As Integer
        Dim cadena As String
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        cadena = "ALTER TABLE ARC DROP COLUMN DOCARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN TIPARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN NUMARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN FORARC"
        Sql(Arregla_Sql(cadena))
        ' OBSARC is dropped here and added again at the end as TEXT, so the drop must come first.
        ' Its existing contents do not survive the step.
        cadena = "ALTER TABLE ARC DROP COLUMN OBSARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN ARC1ARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN NOMARC1ARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN EXTARC1ARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN ARC2ARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN EXTARC2ARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN NOMARC2ARC"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE ARC DROP COLUMN TXTARC"
        Sql(Arregla_Sql(cadena))
        ' Runs last, after the drop of the same name above. Under Resume Next, if that drop had
        ' failed, this add would also fail and OBSARC would keep its old type.
        cadena = "ALTER TABLE ARC ADD OBSARC TEXT"
        Sql(Arregla_Sql(cadena))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_884_885()
        Dim nuevaversion As String
        Dim r As Integer
        Dim cadena As String
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' Adds the integer CLIDEVE column to DEVE.
        cadena = "ALTER TABLE DEVE ADD CLIDEVE INTEGER"
        Sql(Arregla_Sql(cadena))


        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates DDPTCS with a key built in engine-specific SQL, then adds twenty decimal columns,
    ''' P01DDPTC to P20DDPTC, to DDPTC.
    ''' </summary>
    Public Sub Version_883_884()
        Dim nuevaversion As String
        Dim r As Integer
        Dim cadena As String
        r = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(r, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        '-ACTUALIZAR LAS VERSIONES DE LAS BASES DE DATOS QUE TENGA LA EMPRESA
        If Iniciando7 Then On Error Resume Next
        ' The CREATE TABLE text separates its columns with tab characters. It defines five NOT
        ' NULL key columns, three nullable columns (MOD, COL, ALM) and twenty nullable integer
        ' columns, C01 to C20.
        cadena = "CREATE TABLE DDPTCS(" & vbTab & "DOCDDPTCS CHAR(3) NOT NULL," & vbTab & "TIPDDPTCS CHAR(1) NOT NULL," & _
                 vbTab & "SERDDPTCS CHAR(3) NOT NULL," & vbTab & "NUMDDPTCS INTEGER NOT NULL," & vbTab & "LINDDPTCS INTEGER NOT NULL," & _
                 vbTab & "MODDDPTCS CHAR(15) NULL," & vbTab & "COLDDPTCS CHAR(4) NULL," & vbTab & "ALMDDPTCS INTEGER NULL," & _
                 vbTab & "C01DDPTCS INTEGER NULL," & vbTab & "C02DDPTCS INTEGER NULL," & vbTab & "C03DDPTCS INTEGER NULL," & _
                 vbTab & "C04DDPTCS INTEGER NULL," & vbTab & "C05DDPTCS INTEGER NULL," & vbTab & "C06DDPTCS INTEGER NULL," & _
                 vbTab & "C07DDPTCS INTEGER NULL," & vbTab & "C08DDPTCS INTEGER NULL," & vbTab & "C09DDPTCS INTEGER NULL," & _
                 vbTab & "C10DDPTCS INTEGER NULL," & vbTab & "C11DDPTCS INTEGER NULL," & vbTab & "C12DDPTCS INTEGER NULL," & _
                 vbTab & "C13DDPTCS INTEGER NULL," & vbTab & "C14DDPTCS INTEGER NULL," & vbTab & "C15DDPTCS INTEGER NULL," & _
                 vbTab & "C16DDPTCS INTEGER NULL," & vbTab & "C17DDPTCS INTEGER NULL," & vbTab & "C18DDPTCS INTEGER NULL," & _
                 vbTab & "C19DDPTCS INTEGER NULL," & vbTab & "C20DDPTCS INTEGER NULL)"
        Sql(Arregla_Sql(cadena))
        ' The key is built per engine and passed straight to Sql without Arregla_Sql. On SQL
        ' Server it is a clustered primary key added WITH NOCHECK on the PRIMARY filegroup;
        ' otherwise it is a unique index with the same name, I_DDPTCS. Both list the columns as
        ' LIN, NUM, SER, DOC, TIP, not in their table order.
        If SqlServer Then
            Sql("ALTER TABLE DDPTCS WITH NOCHECK ADD CONSTRAINT [I_DDPTCS] PRIMARY KEY CLUSTERED (LINDDPTCS,NUMDDPTCS,SERDDPTCS,DOCDDPTCS,TIPDDPTCS) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX I_DDPTCS ON DDPTCS(LINDDPTCS,NUMDDPTCS,SERDDPTCS,DOCDDPTCS,TIPDDPTCS)")
        End If
        ' The twenty P columns are added one statement each and are numbered like the C columns of
        ' DDPTCS. Under Resume Next, any that already exist are skipped individually.
        cadena = "ALTER TABLE DDPTC ADD P01DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P02DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P03DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P04DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P05DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P06DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P07DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P08DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P09DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P10DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P11DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P12DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P13DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P14DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P15DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P16DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P17DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P18DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P19DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))
        cadena = "ALTER TABLE DDPTC ADD P20DDPTC DECIMAL"
        Sql(Arregla_Sql(cadena))


        MiVersion = nuevaversion
        ' The version is recorded only after all twenty columns have been handled. Without
        ' Iniciando7, a failure above leaves VER at the X marker.
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'")

        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()
    End Sub
#End Region

End Class
