' Schema upgrade steps that each move the database and the in-memory MiVersion forward by exactly
' one version. Every Version_ sub follows the same sequence: it derives the next version from
' MiVersion, marks the VERSION row with an X prefix, logs and shows progress on the Abriendo
' label, runs its DDL through Arregla_Sql and Datos.Sql, then stores the new version both in
' MiVersion and in VERSION. The steps share MiVersion, SqlServer and Iniciando7, and because each
' increments whatever MiVersion holds, running them out of sequence writes version numbers that do
' not match the schema they applied.
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Gma.QrCodeNet.Encoding

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the integer column CODPROCCO to table CCO.
    ''' </summary>
    Sub Version_871_872()
        Dim Prox_Version As String

        ' Characters 3 to 5 of MiVersion are read as a number and incremented. For example,
        ' "01871" gives Mid "871", Num 872, and the result is "01" & "872" = "01872". Format "000"
        ' pads to three digits, so a Num of 1000 would make the string one character longer.
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Prox_Version = Strings.Left(MiVersion, 2) & Format(Num, "000")

        ' The current version is written with an X prefix before any DDL runs. If the step stops
        ' before the final update, the VERSION row keeps this marked value instead of a completed
        ' version number.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Prox_Version & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Prox_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and cursor before the blocking SQL calls start.
        Application.DoEvents()


        ' With Iniciando7 set, any failing statement from here on, such as an ADD of a column that
        ' already exists, is skipped and the version is still advanced. Without it, the error
        ' propagates and VERSION stays X-marked. The statements above this line are not covered by
        ' the handler.
        If Iniciando7 Then On Error Resume Next
        Dim Sql As String

        Sql = "ALTER TABLE CCO ADD CODPROCCO INTEGER"
        ' DDL goes through Arregla_Sql before execution, while the VERSION updates are sent to
        ' Datos.Sql unchanged.
        Datos.Sql(Arregla_Sql(Sql))

        ' MiVersion is updated before the database row so that the next Version_ step computes its
        ' number from this new value.
        MiVersion = Prox_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Prox_Version & "'")
        Abriendo.Text = "Nueva versión " & Prox_Version & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Applies no schema change and only advances the version number.
    ''' </summary>
    Sub Version_870_871()
        Dim Prox_Version As String

        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Prox_Version = Strings.Left(MiVersion, 2) & Format(Num, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Prox_Version & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Prox_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        ' Nothing follows except the version write, so with Iniciando7 set even a failure of that
        ' write is skipped.
        If Iniciando7 Then On Error Resume Next

        MiVersion = Prox_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Prox_Version & "'")
        Abriendo.Text = "Nueva versión " & Prox_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_869_870()
        Dim Prox_Version As String

        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Prox_Version = Strings.Left(MiVersion, 2) & Format(Num, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Prox_Version & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Prox_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Sql As String

        ' HVEI is keyed on MATHVEI plus LINHVEI, so a LINHVEI value only has to be unique within
        ' one MATHVEI. All columns except OBSHVEI are NOT NULL.
        Sql = "CREATE TABLE HVEI ( MATHVEI CHAR(12) NOT NULL ,  LINHVEI INTEGER NOT NULL ,  FECHVEI DATETIME NOT NULL ,  HORHVEI DECIMAL NOT NULL,  USUHVEI CHAR(10) NOT NULL,  CLVHVEI CHAR(2) NOT NULL,  KILHVEI DECIMAL NOT NULL,  IMPHVEI DECIMAL NOT NULL,  OBSHVEI MEMO )  "
        Datos.Sql(Arregla_Sql(Sql))
        ' SqlServer selects the dialect. SQL Server gets a clustered primary key constraint, and
        ' any other engine gets a unique index of the same name on the same two columns.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [HVEI] WITH NOCHECK ADD CONSTRAINT [I_HVEI] PRIMARY KEY CLUSTERED ([MATHVEI],[LINHVEI]) ON [PRIMARY]")
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_HVEI] ON [HVEI]([MATHVEI],[LINHVEI])")
        End If


        MiVersion = Prox_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Prox_Version & "'")
        Abriendo.Text = "Nueva versión " & Prox_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_868_869()
        Dim Prox_Version As String

        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Prox_Version = Strings.Left(MiVersion, 2) & Format(Num, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Prox_Version & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Prox_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Sql As String

        ' CPC, CAC and CFC each receive the same pair: a one-character flag and a binary image
        ' column.
        Sql = "ALTER TABLE CPC ADD ISNCPC CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql))
        ' The image column type depends on the engine: IMAGE on SQL Server and OLEOBJECT
        ' otherwise.
        If SqlServer Then
            Sql = "ALTER TABLE CPC ADD IMACPC IMAGE"
            Datos.Sql(Arregla_Sql(Sql))
        Else
            Sql = "ALTER TABLE CPC ADD IMACPC OLEOBJECT"
            Datos.Sql(Arregla_Sql(Sql))
        End If

        Sql = "ALTER TABLE CAC ADD ISNCAC CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql))
        If SqlServer Then
            Sql = "ALTER TABLE CAC ADD IMACAC IMAGE"
            Datos.Sql(Arregla_Sql(Sql))
        Else
            Sql = "ALTER TABLE CAC ADD IMACAC OLEOBJECT"
            Datos.Sql(Arregla_Sql(Sql))
        End If

        Sql = "ALTER TABLE CFC ADD ISNCFC CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql))
        If SqlServer Then
            Sql = "ALTER TABLE CFC ADD IMACFC IMAGE"
            Datos.Sql(Arregla_Sql(Sql))
        Else
            Sql = "ALTER TABLE CFC ADD IMACFC OLEOBJECT"
            Datos.Sql(Arregla_Sql(Sql))
        End If


        MiVersion = Prox_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Prox_Version & "'")
        Abriendo.Text = "Nueva versión " & Prox_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_867_868()
        Dim Prox_Version As String

        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Prox_Version = Strings.Left(MiVersion, 2) & Format(Num, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Prox_Version & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Prox_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Sql As String

        ' Widens VALPAR to 300 characters.
        Sql = "ALTER TABLE PAR ALTER COLUMN VALPAR VARCHAR(300)"
        Datos.Sql(Arregla_Sql(Sql))

        ' TLV holds one row per CLITLV. It has four groups (S1 to S4) of seven one-character
        ' columns, 28 flags in all, plus a 65-character OBSTLV.
        Sql = "CREATE TABLE TLV ( CLITLV INT NOT NULL ,  S1LTLV CHAR(1) ,  S1MTLV CHAR(1) ,  S1XTLV CHAR(1) ,  S1JTLV CHAR(1) ,  S1VTLV CHAR(1) ,  S1STLV CHAR(1) ,  S1DTLV CHAR(1) ,  S2LTLV CHAR(1) ,  S2MTLV CHAR(1) ,  S2XTLV CHAR(1) ,  S2JTLV CHAR(1) ,  S2VTLV CHAR(1) ,  S2STLV CHAR(1) ,  S2DTLV CHAR(1) ,  S3LTLV CHAR(1) ,  S3MTLV CHAR(1) ,  S3XTLV CHAR(1) ,  S3JTLV CHAR(1) ,  S3VTLV CHAR(1) ,  S3STLV CHAR(1) ,  S3DTLV CHAR(1) ,  S4LTLV CHAR(1) ,  S4MTLV CHAR(1) ,  S4XTLV CHAR(1) ,  S4JTLV CHAR(1) ,  S4VTLV CHAR(1) ,  S4STLV CHAR(1) ,  S4DTLV CHAR(1) ,  OBSTLV VARCHAR(65)   ) "
        Datos.Sql(Arregla_Sql(Sql))
        ' The key is enforced the same way as in the other new tables: a clustered primary key on
        ' SQL Server, a unique index elsewhere.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [TLV] WITH NOCHECK ADD CONSTRAINT [I_TLV] PRIMARY KEY CLUSTERED ([CLITLV]) ON [PRIMARY]")
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_TLV] ON [TLV]([CLITLV])")
        End If

        ' HTLV keeps numbered lines per CLIHTLV under a composite key. Unlike HORHVEI in HVEI,
        ' HORHTLV is nullable here.
        Sql = "CREATE TABLE HTLV ( CLIHTLV INTEGER NOT NULL ,  LINHTLV INTEGER NOT NULL ,  FECHTLV DATETIME NOT NULL ,  HORHTLV DECIMAL,  USUHTLV CHAR(10) NOT NULL,  CLVHTLV CHAR(2) NOT NULL,  OBSHTLV MEMO )  "
        Datos.Sql(Arregla_Sql(Sql))
        If SqlServer Then
            Datos.Sql("ALTER TABLE [HTLV] WITH NOCHECK ADD CONSTRAINT [I_HTLV] PRIMARY KEY CLUSTERED ([CLIHTLV],[LINHTLV]) ON [PRIMARY]")
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_HTLV] ON [HTLV]([CLIHTLV],[LINHTLV])")
        End If

        MiVersion = Prox_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Prox_Version & "'")
        Abriendo.Text = "Nueva versión " & Prox_Version & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_866_867()
        Dim Prox_Version As String

        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Prox_Version = Strings.Left(MiVersion, 2) & Format(Num, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Prox_Version & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Prox_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Sql As String

        ' Adds a 65-character DESCLG column to CLG. Existing rows get no value.
        Sql = "ALTER TABLE CLG ADD DESCLG VARCHAR(65)"
        Datos.Sql(Arregla_Sql(Sql))

        MiVersion = Prox_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Prox_Version & "'")
        Abriendo.Text = "Nueva versión " & Prox_Version & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_865_866()
        Dim Prox_Version As String

        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Prox_Version = Strings.Left(MiVersion, 2) & Format(Num, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Prox_Version & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Prox_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Sql As String

        ' The new flag is filled with 'N' for every existing row so that old rows do not hold
        ' nulls. The UPDATE must follow the ADD. Under Iniciando7 it also runs when the ADD fails,
        ' so it rewrites every row to 'N' each time this step executes.
        Sql = "ALTER TABLE BAL ADD TSNBAL CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql))
        Datos.Sql("UPDATE BAL SET TSNBAL = 'N'")


        ' Five CL/CT pairs numbered 01 to 05, each an integer plus a 25-character text column.
        ' They are added one statement at a time so a failure on one column does not stop the
        ' others under Iniciando7.
        Sql = "ALTER TABLE BAL ADD CL01BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD CT01BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD CL02BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD CT02BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD CL03BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD CT03BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD CL04BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD CT04BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD CL05BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD CT05BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        ' Five PL/PT pairs follow with the same shape as the CL/CT pairs. None of these columns is
        ' initialized, so existing BAL rows keep nulls in them.
        Sql = "ALTER TABLE BAL ADD PL01BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD PT01BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD PL02BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD PT02BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD PL03BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD PT03BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD PL04BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD PT04BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        Sql = "ALTER TABLE BAL ADD PL05BAL INTEGER"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE BAL ADD PT05BAL VARCHAR(25)"
        Datos.Sql(Arregla_Sql(Sql))

        ' Closes the step the same way as the others: MiVersion first, then the VERSION row
        ' without the X prefix.
        MiVersion = Prox_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Prox_Version & "'")
        Abriendo.Text = "Nueva versión " & Prox_Version & " actualizada"
        Application.DoEvents()
    End Sub

End Class
