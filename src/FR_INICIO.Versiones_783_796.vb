' Moves a database schema forward one version number at a time, with each Version_X_Y sub handling
' a single increment. Every sub reads the shared MiVersion field and derives the next number from
' it. It then writes an X-prefixed copy of the current number to the VERSION table and runs its
' schema statements through sql, mostly after Arregla_Sql. Finally it stores the new number both
' in VERSION and back in MiVersion, so the next sub starts from that number. Because the target
' comes from MiVersion rather than from the sub's name, the stored value alone decides what gets
' written, and several steps rely on objects that earlier ones create, such as CFGART from
' Version_786_787 or COSKMVEI from Version_793_794. Progress is shown on the Abriendo control, and
' SqlServer selects the statement variant where the two database kinds differ.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the DIECHO integer column to CHO and advances the stored version by one.
    ''' </summary>
    Sub Version_795_796()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer

        ' Only characters 3 to 5 of MiVersion are treated as the counter: for "10795", Mid gives
        ' "795" and k becomes 796. If those characters are not digits, Val returns 0 and k becomes
        ' 1.
        k = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are kept as they are, and the counter is padded to three
        ' digits, so "10795" becomes "10796". A counter past 999 would give four digits, because
        ' "000" only sets a minimum width.
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        ' The current number is stored with a leading X before any schema change runs. If the sub
        ' stops partway, VERSION keeps this marked value instead of a clean number.
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        ' DoEvents lets the label text and the wait cursor appear before the blocking schema
        ' statements start.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' The error handler is installed only when Iniciando7 is set. In that case a failing
        ' ALTER, for example on a column that already exists, is skipped and the version still
        ' advances. Otherwise any raised error leaves the sub before the new number is written.
        If Iniciando7 Then
            On Error Resume Next
        End If

        q = "ALTER TABLE CHO ADD DIECHO INT"
        sql(Arregla_Sql(q), "", False, True)

        ' MiVersion is updated before VERSION, and it is the value the next Version_ sub reads to
        ' compute its own target.
        MiVersion = MiVersionNew
        ' Overwrites the X-marked value with the plain new number, which marks the step as
        ' finished.
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Replaces the integer COSKMVEI column added by Version_793_794 with a DECIMAL column, and
    ''' adds TRACHO to CHO.
    ''' </summary>
    Sub Version_794_795()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim ds As DataSet
        Dim n As Long, k As Integer

        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' SQL Server refuses to drop a column that still has a default constraint bound to it. The
        ' DEFAULT 0 added in Version_793_794 therefore has to be removed first.
        If SqlServer Then
            ' The default constraint has a generated name, so it is looked up among the objects
            ' owned by VEI whose name contains COSK. Only the first matching row is dropped.
            ds = Sel("SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('VEI') AND NAME LIKE '%COSK%'", "", "", False, False, "", "", False)
            If ds.Tables(0).Rows.Count > 0 Then
                sql("ALTER TABLE VEI DROP CONSTRAINT " & ds.Tables(0).Rows(0).Item(0), "", False, True)
            End If
            ' Both branches drop the column the same way; only the SQL Server branch needs the
            ' constraint step before it.
            sql(Arregla_Sql("ALTER TABLE VEI DROP COLUMN COSKMVEI"), "", False, True)
        Else
            sql(Arregla_Sql("ALTER TABLE VEI DROP COLUMN COSKMVEI"), "", False, True)
        End If

        ' On SQL Server, NOT NULL DEFAULT 0 fills existing rows with zero. The other branch adds a
        ' nullable column with no default, so existing rows stay empty there.
        If SqlServer Then
            sql(Arregla_Sql("ALTER TABLE VEI ADD COSKMVEI DECIMAL NOT NULL DEFAULT 0"), "", False, True)
        Else
            sql(Arregla_Sql("ALTER TABLE VEI ADD COSKMVEI DECIMAL"), "", False, True)
        End If

        ' Runs after the VEI changes, but it does not depend on them.
        q = "ALTER TABLE CHO ADD TRACHO MEMO"
        sql(Arregla_Sql(q), "", False, True)

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the COSKMVEI integer column to VEI, which Version_794_795 later drops and recreates.
    ''' </summary>
    Sub Version_793_794()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer

        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' SQL Server cannot add a NOT NULL column to a table that has rows unless a default is
        ' given. The DEFAULT 0 here is the constraint that Version_794_795 later has to find and
        ' drop.
        If SqlServer Then
            sql(Arregla_Sql("ALTER TABLE VEI ADD COSKMVEI INT NOT NULL DEFAULT 0"), "", False, True)
        Else
            sql(Arregla_Sql("ALTER TABLE VEI ADD COSKMVEI INT"), "", False, True)
        End If

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds three CHO columns: a long text field and two single-character fields.
    ''' </summary>
    Sub Version_792_793()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer

        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Each statement runs on its own, so with the Iniciando7 handler active, one failure does
        ' not stop the others.
        q = "ALTER TABLE CHO ADD OBSCHO MEMO"
        sql(Arregla_Sql(q), "", False, True)

        q = "ALTER TABLE CHO ADD TRASNCHO CHAR(1)"
        sql(Arregla_Sql(q), "", False, True)

        q = "ALTER TABLE CHO ADD ORTSNCHO CHAR(1)"
        sql(Arregla_Sql(q), "", False, True)

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds two long text columns to CFGART, the table created in Version_786_787.
    ''' </summary>
    Sub Version_791_792()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer

        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' These statements need CFGART to exist already, so this step only works once
        ' Version_786_787 has run.
        q = "ALTER TABLE CFGART ADD CO1CFGART MEMO"
        sql(Arregla_Sql(q), "", False, True)

        q = "ALTER TABLE CFGART ADD CO2CFGART MEMO"
        sql(Arregla_Sql(q), "", False, True)

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a single-character column and a decimal column to CPC.
    ''' </summary>
    Sub Version_790_791()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer

        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' These are the CPC counterparts of the TARCRC and TOTAJUCRC columns that Version_786_787
        ' adds to CRC.
        q = "ALTER TABLE CPC ADD TARCPC CHAR(1)"
        sql(Arregla_Sql(q), "", False, True)

        q = "ALTER TABLE CPC ADD TOTAJUCPC DECIMAL"
        sql(Arregla_Sql(q), "", False, True)

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds one text column to CRC and three decimal columns to DPC.
    ''' </summary>
    Sub Version_789_790()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer

        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' The four statements are independent of each other, so their order does not matter.
        q = "ALTER TABLE CRC ADD OBSCRC MEMO"
        sql(Arregla_Sql(q), "", False, True)

        q = "ALTER TABLE DPC ADD PVPDPC DECIMAL"
        sql(Arregla_Sql(q), "", False, True)

        q = "ALTER TABLE DPC ADD HORDPC DECIMAL"
        sql(Arregla_Sql(q), "", False, True)

        q = "ALTER TABLE DPC ADD PVPHORDPC DECIMAL"
        sql(Arregla_Sql(q), "", False, True)

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Makes no schema change; it only advances the stored version number.
    ''' </summary>
    Sub Version_788_789()
        Dim MiVersionActual, MiVersionNew As String


        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer


        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With no statements between the handler and the version write, this step only marks and
        ' then renumbers VERSION.
        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the COL1CFGART and COL2CFGART columns to CFGART.
    ''' </summary>
    Sub Version_787_788()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer


        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' No On Error handler is set in this sub, whatever Iniciando7 is. A raised error here
        ' would therefore leave VERSION holding the X-marked number.
        sql(Arregla_Sql("ALTER TABLE CFGART ADD COL1CFGART MEMO"), "", False, True)
        sql(Arregla_Sql("ALTER TABLE CFGART ADD COL2CFGART MEMO"), "", False, True)


        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the CFGART table with its key on CODCFGART, then adds columns to CHO and CRC.
    ''' </summary>
    Sub Version_786_787()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer


        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Only CODCFGART and DESCFGART are declared NOT NULL, which the key on CODCFGART requires.
        ' The key itself is added by the next statement, so it has to run after the table exists.
        sql(Arregla_Sql("CREATE TABLE CFGART ( " &
            "CODCFGART VARCHAR(10) NOT NULL , " &
             " DESCFGART VARCHAR(65) NOT NULL , " &
             " PROCFGART INTEGER , " &
             " RAICFGART VARCHAR(15) , " &
             " UBICFGART VARCHAR(200) , " &
             " ACDCFGART CHAR(1) , " &
             " NUECFGART CHAR(1) , " &
             " PVPCFGART CHAR(1) , " &
             " HOJCFGART VARCHAR(50) " &
         ") "), "", False, True)
        ' SQL Server gets a clustered primary key added WITH NOCHECK. The other branch enforces
        ' uniqueness of CODCFGART through a unique index with the same name, I_CFGART.
        If SqlServer Then
            sql("ALTER TABLE [CFGART] WITH NOCHECK ADD CONSTRAINT [I_CFGART] PRIMARY KEY CLUSTERED ([CODCFGART]) ON [PRIMARY]", "", False, True)
        Else
            sql("CREATE UNIQUE INDEX [I_CFGART] ON [CFGART]([CODCFGART])", "", False, True)
        End If



        ' These columns are independent of CFGART and run after it only because of statement
        ' order. Like the rest of this sub, they have no error handler.
        sql(Arregla_Sql("ALTER TABLE CHO ADD DAT1CHO VARCHAR(100)"), "", False, True)
        sql(Arregla_Sql("ALTER TABLE CRC ADD TARCRC CHAR(1)"), "", False, True)
        sql(Arregla_Sql("ALTER TABLE CRC ADD TOTAJUCRC DECIMAL"), "", False, True)
        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a text column to CAJM and fills it, then adds three columns to CHO, one of which is an
    ''' image column.
    ''' </summary>
    Sub Version_785_786()
        Dim MiVersionActual, MiVersionNew As String
        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer


        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' This sub sets no On Error handler, so a column that already exists raises an error and
        ' stops the step before VERSION is renumbered.
        sql(Arregla_Sql("ALTER TABLE CAJM ADD BCOCAJM VARCHAR(12)"), "", False, True)
        ' Runs right after the column is added and sets it to 'C' on every existing CAJM row. It
        ' must follow the ALTER because the column does not exist before it.
        sql("UPDATE CAJM SET BCOCAJM = 'C'", "", False, True)
        ' The branches differ only in the image column type, IMAGE or OLEOBJECT. ISNCHO is added
        ' identically in both branches.
        If SqlServer Then
            sql(Arregla_Sql("ALTER TABLE CHO ADD ISNCHO CHAR(1)"), "", False, True)
            sql(Arregla_Sql("ALTER TABLE CHO ADD IMACHO IMAGE"), "", False, True)
        Else
            sql(Arregla_Sql("ALTER TABLE CHO ADD ISNCHO CHAR(1)"), "", False, True)
            sql(Arregla_Sql("ALTER TABLE CHO ADD IMACHO OLEOBJECT"), "", False, True)
        End If
        sql(Arregla_Sql("ALTER TABLE CHO ADD FICBOLCHO VARCHAR(50)"), "", False, True)

        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Makes no schema change and only advances the stored version number.
    ''' </summary>
    Sub Version_784_785()
        Dim MiVersionActual, MiVersionNew As String

        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer


        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Renumbering still follows the X mark written above, so VERSION ends with the plain new
        ' number.
        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Makes no schema change and only advances the stored version number.
    ''' </summary>
    Sub Version_783_784()
        Dim MiVersionActual, MiVersionNew As String

        Dim q, PRG, cta, RAI As String
        Dim n As Long, k As Integer


        k = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(MiVersion, 1, 2) & Format(k, "000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNew & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNew & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' MiVersion is set here before VERSION, as in every other sub, so whatever runs next reads
        ' the new number.
        MiVersion = MiVersionNew
        sql("UPDATE VERSION SET VER = '" & MiVersionNew & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub

End Class
