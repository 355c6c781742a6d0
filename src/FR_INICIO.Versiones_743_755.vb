' Each method moves the database schema forward one step, from the version held in MiVersion to
' the next, and all of them run the same sequence. The sequence works out the next version from
' characters 3 to 5 and writes the current version with an X prefix into VERSION. It then logs and
' shows progress on Abriendo and runs ALTER and UPDATE statements through Datos.Sql, most of them
' first passed through Arregla_Sql. Last, it sets MiVersion and stores the new version. The
' methods share MiVersion, SqlServer, Iniciando7 and Glo_Catalogo, and each reads MiVersion as the
' previous step left it, so they must be called one after another in ascending order.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_754_755()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Dim Indice As Short
        ' Only characters 3 to 5 are incremented and the first two are kept. For example, "AB754"
        ' gives Nueva 755 and Nueva_Version "AB755". A non-numeric or short middle part makes Val
        ' return 0, giving "AB001". A middle part of 999 gives "1000", which makes the string one
        ' character longer.
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        ' The stored version gets an X prefix before any schema change. It is replaced by the
        ' plain new version only at the end, so if the step stops partway, VERSION keeps the
        ' X-marked value.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        ' The wait cursor plus DoEvents lets the progress label repaint before the ALTER
        ' statements block the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is true, any error from here on is skipped and the next statement runs,
        ' so the step still reaches the version update. When it is false, an error leaves the
        ' method before MiVersion and VERSION are advanced.
        If Iniciando7 Then On Error Resume Next
        ' Each of the 20 passes adds one pair of columns, because Format pads Indice to two
        ' digits. Pass 1 adds T01CES and P01CES, and pass 20 adds T20CES and P20CES, for 40
        ' columns in all.
        For Indice = 1 To 20
            Sql = "ALTER TABLE CES ADD T" & Format(Indice, "00") & "CES VARCHAR(20)"
            Sql = Arregla_Sql(Sql)
            Call Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE CES ADD P" & Format(Indice, "00") & "CES DECIMAL"
            Sql = Arregla_Sql(Sql)
            Call Datos.Sql(Sql, "", False, True)
        Next
        ' Two date columns are added after the loop, so they land after the numbered pairs.
        Sql = "ALTER TABLE CES ADD FEACES DATETIME"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CES ADD FERCES DATETIME"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)
        ' MiVersion is set before the final write so that the next upgrade method computes its
        ' target from the new value. For example, 755 leads on to 756.
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_753_754()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Both tables get a 50-character column of the same shape, one statement each, in the same
        ' error mode as the rest of the step.
        Sql = "ALTER TABLE AFC ADD EMAAFC VARCHAR(50)"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE AFP ADD EMAAFP VARCHAR(50)"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_752_753()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' MEMO is handed to Arregla_Sql like every other DDL text in these methods, and only its
        ' result is executed.
        Sql = Arregla_Sql("ALTER TABLE ART ADD FMUART MEMO")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE DES ADD DESDES VARCHAR(65)")
        Call Datos.Sql(Sql, "", False, True)
        ' The UPDATE ... FROM ... INNER JOIN form is SQL Server syntax, so it runs only there. On
        ' other engines, DESDES stays as the ALTER left it.
        If SqlServer Then
            ' DESDES is filled from ART's DESART only where it is NULL or empty, so values already
            ' present are not overwritten. Rows with no matching CODART are left alone.
            Sql = "UPDATE DES SET DESDES = DESART FROM DES INNER JOIN ART ON MATDES = CODART WHERE ISNULL(DESDES,'') = ''"
            Call Datos.Sql(Sql, "", False, True)
        End If
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_751_752()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' DECIMAL(19,8) allows 11 digits before the point and 8 after. Both PESDES and CANDES get
        ' the same precision.
        Sql = Arregla_Sql("ALTER TABLE DES ALTER COLUMN PESDES DECIMAL(19,8)")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE DES ALTER COLUMN CANDES DECIMAL(19,8)")
        Call Datos.Sql(Sql, "", False, True)
        ' The version advances whether or not the two ALTER COLUMN statements succeeded, provided
        ' no unhandled error left the method first.
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_750_751()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' MsgBox blocks until the user dismisses it, so the upgrade sequence pauses here.
        MsgBox(MiVersion & " ---> " & Nueva_Version & " *** AVISO *** Esta actualización adapta el NUEVO PLAN CONTABLE vigente a partir del 1 de enero de 2008" & vbCr & _
               "a las nuevas estructuras publicadas recientemente. Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo." & vbCr & vbCr & _
               "                 *** Pulse intro para continuar ***")
        ' The Then branch is empty. The second message appears only when neither Empresa call
        ' returns true. Both calls are evaluated because Or does not short-circuit.
        If Empresa("BALANCES") Or Empresa("COITI") Then
        Else
            ' No schema change is made on either branch. The version still advances below even
            ' when this message is shown.
            MsgBox("ESTA VERSIÓN QUE CREA EL PLAN CONTABLE YA NO ESTÁ DISPONIBLE. DEBERÁ CARGAR LOS FICHEROS ITE y RIT DE OTRA EMPRESA MÁS ACTUALIZADA.")
        End If
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_749_750()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The four statements run in order on every engine: two CHAR(1) columns, then two INTEGER
        ' columns.
        Sql = Arregla_Sql("ALTER TABLE DEN ADD KOUDEN CHAR(1)")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE DRR ADD KOUDRR CHAR(1)")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE DEN ADD ALMDEN INTEGER")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE DRR ADD ALMDRR INTEGER")
        Call Datos.Sql(Sql, "", False, True)
        ' On SQL Server only, the new KOU columns are copied from KOUART through the article join.
        ' Rows without a matching CODART keep what the ALTER gave them, and other engines get no
        ' copy.
        If SqlServer Then
            Sql = "UPDATE DEN SET KOUDEN = KOUART FROM DEN INNER JOIN ART ON ARTDEN = CODART"
            Call Datos.Sql(Sql, "", False, True)
            Sql = "UPDATE DRR SET KOUDRR = KOUART FROM DRR INNER JOIN ART ON ARTDRR = CODART"
            Call Datos.Sql(Sql, "", False, True)
        End If
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_748_749()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server, NOT NULL DEFAULT 0 fills every existing row with 0. The other branch adds
        ' a nullable column with no default, so existing rows hold NULL there.
        If SqlServer Then
            Sql = Arregla_Sql("ALTER TABLE DEN ADD ASIPESDEN DECIMAL NOT NULL DEFAULT 0")
            Call Datos.Sql(Sql, "", False, True)
            Sql = Arregla_Sql("ALTER TABLE DRR ADD ASIPESDRR DECIMAL NOT NULL DEFAULT 0")
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = Arregla_Sql("ALTER TABLE DEN ADD ASIPESDEN DECIMAL")
            Call Datos.Sql(Sql, "", False, True)
            Sql = Arregla_Sql("ALTER TABLE DRR ADD ASIPESDRR DECIMAL")
            Call Datos.Sql(Sql, "", False, True)
        End If
        ' The same closing sequence as every other step: set MiVersion first, then store the new
        ' version without the X prefix.
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_747_748()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' PERALQART must exist before the next UPDATE. If the ALTER fails while Iniciando7 is
        ' false, the method leaves before the UPDATE runs.
        Sql = Arregla_Sql("ALTER TABLE ART ADD PERALQART CHAR(1)")
        Call Datos.Sql(Sql, "", False, True)
        ' This statement runs on every engine and is not passed through Arregla_Sql. Only rows
        ' with AODART = 'A' get 'D', and all other rows keep the value the ALTER gave them.
        Sql = "UPDATE ART SET PERALQART = 'D' WHERE AODART = 'A'"
        Call Datos.Sql(Sql, "", False, True)
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_746_747()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' A single INTEGER column is added. Existing rows get no default value from this
        ' statement.
        Sql = Arregla_Sql("ALTER TABLE BCO ADD CLIBCO INTEGER")
        Call Datos.Sql(Sql, "", False, True)
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_745_746()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The first four statements run on every engine. Only the two CARDOM columns below depend
        ' on SqlServer.
        Sql = Arregla_Sql("ALTER TABLE POB ADD TXTPOB MEMO")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE ART ADD LOTFABART VARCHAR(20)")
        Call Datos.Sql(Sql, "", False, True)
        ' This changes the existing LOTPRO column to VARCHAR(20) instead of adding a new column.
        ' Whether existing data fits depends on its current contents.
        Sql = Arregla_Sql("ALTER TABLE PRO ALTER COLUMN LOTPRO VARCHAR(20)")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE DF2 ADD MERDF2 DECIMAL")
        Call Datos.Sql(Sql, "", False, True)
        ' This follows the same pattern as the ASIPES columns. On SQL Server, existing CLI and PRO
        ' rows get 'N' through the NOT NULL default, while on other engines the new columns are
        ' left nullable with no default.
        If SqlServer Then
            Sql = Arregla_Sql("ALTER TABLE CLI ADD CARDOMCLI CHAR(1) NOT NULL DEFAULT 'N'")
            Call Datos.Sql(Sql, "", False, True)
            Sql = Arregla_Sql("ALTER TABLE PRO ADD CARDOMPRO CHAR(1) NOT NULL DEFAULT 'N'")
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = Arregla_Sql("ALTER TABLE CLI ADD CARDOMCLI CHAR(1)")
            Call Datos.Sql(Sql, "", False, True)
            Sql = Arregla_Sql("ALTER TABLE PRO ADD CARDOMPRO CHAR(1)")
            Call Datos.Sql(Sql, "", False, True)
        End If
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_744_745()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' MEMO columns are added to DIE and DIP one statement at a time. Each statement fails or
        ' succeeds on its own under the error mode set above.
        Sql = Arregla_Sql("ALTER TABLE DIE ADD AVIDIE MEMO")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE DIP ADD AVIDIP MEMO")
        Call Datos.Sql(Sql, "", False, True)
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_743_744()
        Dim Sql As String
        Dim Nueva As Integer
        Dim Nueva_Version As String
        Nueva = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format$(Nueva, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Four DECIMAL columns are added with no precision given. NOM and OPE each get the IN5 and
        ' IN7 pair.
        Sql = Arregla_Sql("ALTER TABLE NOM ADD IN5NOM DECIMAL")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE NOM ADD IN7NOM DECIMAL")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE OPE ADD IN5OPE DECIMAL")
        Call Datos.Sql(Sql, "", False, True)
        Sql = Arregla_Sql("ALTER TABLE OPE ADD IN7OPE DECIMAL")
        Call Datos.Sql(Sql, "", False, True)
        ' After this, MiVersion holds the next version, so Version_744_745 can run next and read
        ' it.
        MiVersion = Nueva_Version
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

End Class
