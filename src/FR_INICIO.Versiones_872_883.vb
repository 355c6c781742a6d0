' Schema migration steps for the application database, one per version number, each adding
' columns, tables, a view or keys through Datos.Sql. Every step follows the same path: it derives
' the next version from the shared MiVersion field and writes an X-prefixed copy of the current
' version into the VERSION table. It then logs and shows progress on the Abriendo label, runs its
' DDL, and stores the new version both in MiVersion and in VERSION. Each step increments whatever
' MiVersion holds without checking it, so the steps must run one at a time in ascending order,
' each after the previous one has finished. Where table keys are built, the SqlServer flag chooses
' between a clustered primary key constraint and a unique index on the same columns.
Imports System.Data.SqlClient
Imports System.Management
Imports Microsoft.Win32
Imports System.Security.Cryptography

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds GASFIJART to ART only when Se_Sustituye_Tabla("ART") returns False; in the other case
    ''' the step still advances the stored version without touching ART.
    ''' </summary>
    Public Sub Version_882_883()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        ' Val reads the three characters from position 3 as a number and stops at the first
        ' non-digit, so a value such as "05882" gives 882 and MP_siguien becomes 883. A slice with
        ' no leading digits yields 0, and the result is then 1.
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads the new number to three digits, so "05" and 883
        ' give "05883", and 7 would give "007". Past 999 the number prints with four digits and
        ' the string grows to six characters.
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        ' The VERSION row holds an X before the current version while the step runs. It only
        ' returns to a plain version at the final UPDATE, so a step that stops midway leaves the
        ' X-prefixed value stored.
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        ' The log line names both versions and the catalog user, so each step can be traced per
        ' user.
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the new label text and the wait cursor paint before the DDL statements run
        ' on the UI thread and block the form.
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        If Se_Sustituye_Tabla("ART") = False Then Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD GASFIJART DECIMAL"))



        ' MiVersion must change before the next step is called, because that step derives its own
        ' target from it.
        MiVersion = MP_Version
        ' This is the only point where the X marker is replaced, so it must stay the last database
        ' call of the step.
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the PESDEVE decimal column to DEVE.
    ''' </summary>
    Public Sub Version_881_882()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        ' Same derivation as the other steps: with "05881" the slice is 881, so the step writes
        ' "05882".
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        ' This ALTER runs on every call, with no Se_Sustituye_Tabla check like the one guarding
        ' the ART change.
        Datos.Sql(Arregla_Sql("ALTER TABLE DEVE ADD PESDEVE DECIMAL"))


        ' Updated in memory first, then persisted on the next line, matching every other step.
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds ten CHAR(4) columns, C01DIEMODE to C10DIEMODE, to DIEMODE.
    ''' </summary>
    Public Sub Version_880_881()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        ' One ALTER per column, so each column is added as a separate statement; the numbering
        ' uses two digits from C01 to C10.
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C01DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C02DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C03DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C04DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C05DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C06DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C07DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C08DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C09DIEMODE CHAR(4)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD C10DIEMODE CHAR(4)"))
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the CHAR(3) column SERBLQ to BLQ.
    ''' </summary>
    Public Sub Version_879_880()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        Datos.Sql(Arregla_Sql("ALTER TABLE BLQ ADD SERBLQ CHAR(3)"))
        ' The version moves on once the single ALTER has been sent.
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three CHAR(25) columns, CO13MODE, CO23MODE and CO33MODE, to MODE.
    ''' </summary>
    Public Sub Version_878_879()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        ' The three columns share one pattern and differ only in the digit after CO.
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD CO13MODE CHAR(25)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD CO23MODE CHAR(25)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD CO33MODE CHAR(25)"))
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the VARCHAR(30) column SREMODE to MODE.
    ''' </summary>
    Public Sub Version_877_878()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD SREMODE VARCHAR(30)"))
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the VARCHAR(15) column MODEANMODE to MODE.
    ''' </summary>
    Public Sub Version_876_877()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD MODEANMODE VARCHAR(15)"))
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds MARGENDES to DES, rebuilds the VI_CES_DES view over CES and DES, and creates the DF5
    ''' table with its four-column key.
    ''' </summary>
    Public Sub Version_875_876()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        Datos.Sql(Arregla_Sql("ALTER TABLE DES ADD MARGENDES DECIMAL"))
        ' The view is rebuilt after MARGENDES is added, because SQL Server fixes the column list
        ' of a SELECT * view when the view is created; recreating it lets the view expose the new
        ' column. The IF EXISTS test against SYSOBJECTS with type 'V' keeps the DROP from failing
        ' when the view is absent. These two statements go to Datos.Sql directly, without
        ' Arregla_Sql.
        Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'VI_CES_DES' AND TYPE = 'V') DROP VIEW VI_CES_DES")
        ' Joins each CES row to the DES rows whose ARTDES equals ARTCES, so CES rows with no
        ' matching DES row are left out of the view.
        Datos.Sql("CREATE VIEW VI_CES_DES AS SELECT * FROM CES INNER JOIN DES ON CES.ARTCES = DES.ARTDES ")
        ' Every DF5 column except DESDF5 is NOT NULL, so inserts must supply all of them.
        Datos.Sql(Arregla_Sql("CREATE TABLE DF5 ( DOCDF5 CHAR(3) NOT NULL ,  TIPDF5 CHAR(1) NOT NULL ," &
                                "  CFADF5 INTEGER NOT NULL ,  LINDF5 INTEGER NOT NULL ,  FECDF5 DATE NOT NULL ," &
                                "  HORDF5 DECIMAL NOT NULL ,  USUDF5 CHAR(10) NOT NULL ,  CODDF5 VARCHAR(15) NOT NULL ," &
                                "  DESDF5 VARCHAR(65) ,  ALMDF5 INTEGER NOT NULL ,  LOTDF5 VARCHAR(20) NOT NULL ," &
                                "  CANDF5 DECIMAL NOT NULL  ,  PESDF5 DECIMAL NOT NULL )"))
        ' The key comes after CREATE TABLE because both branches refer to DF5. DOCDF5, TIPDF5,
        ' CFADF5 and LINDF5 together identify a row, so two rows with the same document, type and
        ' number need different LINDF5 values.
        If SqlServer = True Then
            Datos.Sql("ALTER TABLE [DF5] WITH NOCHECK ADD CONSTRAINT [I_DF5] PRIMARY KEY CLUSTERED ([DOCDF5]," & _
                              "[TIPDF5],[CFADF5],[LINDF5]) ON [PRIMARY]")
        Else
            ' Other back ends get a unique index named I_DF5 instead of a primary key, which
            ' enforces the same uniqueness on the same four columns.
            Datos.Sql("CREATE UNIQUE INDEX [I_DF5] ON [DF5]([DOCDF5],[TIPDF5],[CFADF5],[LINDF5])")
        End If
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates ETXTC keyed by CODETXTC and adds four VARCHAR(50) columns to MODE.
    ''' </summary>
    Public Sub Version_874_875()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        ' C01ETXTC to C20ETXTC are twenty required integer columns. Only the last four columns,
        ' SCORTETXTC, NCORTETXTC, LCORTETXTC and TEXETXTC, accept NULL.
        Datos.Sql(Arregla_Sql("CREATE TABLE ETXTC ( CODETXTC INT NOT NULL ,  MODETXTC VARCHAR(15) NOT NULL ," &
                                "  COLETXTC CHAR(4) NOT NULL ,  C01ETXTC INTEGER NOT NULL ,  C02ETXTC INTEGER NOT NULL ," &
                                "  C03ETXTC INTEGER NOT NULL ,  C04ETXTC INTEGER NOT NULL ,  C05ETXTC INTEGER NOT NULL ," &
                                "  C06ETXTC INTEGER NOT NULL ,  C07ETXTC INTEGER NOT NULL ,  C08ETXTC INTEGER NOT NULL ," &
                                "  C09ETXTC INTEGER NOT NULL ,  C10ETXTC INTEGER NOT NULL ,  C11ETXTC INTEGER NOT NULL ," &
                                "  C12ETXTC INTEGER NOT NULL ,  C13ETXTC INTEGER NOT NULL ,  C14ETXTC INTEGER NOT NULL ," &
                                "  C15ETXTC INTEGER NOT NULL ,  C16ETXTC INTEGER NOT NULL ,  C17ETXTC INTEGER NOT NULL ," &
                                "  C18ETXTC INTEGER NOT NULL ,  C19ETXTC INTEGER NOT NULL ,  C20ETXTC INTEGER NOT NULL ," &
                                "  SCORTETXTC CHAR(3) ,  NCORTETXTC INTEGER ,  LCORTETXTC INTEGER ,  TEXETXTC VARCHAR(65)   ) "))
        ' The key is CODETXTC alone, so each code can appear only once. The branch mirrors the one
        ' used for DF5.
        If SqlServer = True Then
            Datos.Sql("ALTER TABLE [ETXTC] WITH NOCHECK ADD CONSTRAINT [I_ETXTC] PRIMARY KEY CLUSTERED ([CODETXTC]) ON [PRIMARY]")
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_ETXTC] ON [ETXTC]([CODETXTC])")
        End If
        ' ETCOM1MODE to ETCOM3MODE and ETCAR1MODE are each added by their own ALTER, after ETXTC
        ' already exists.
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD ETCOM1MODE VARCHAR(50)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD ETCOM2MODE VARCHAR(50)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD ETCOM3MODE VARCHAR(50)"))
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD ETCAR1MODE VARCHAR(50)"))

        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds two decimal columns, ENTCDCTC and PAGCDCTC, to CDCTC.
    ''' </summary>
    Public Sub Version_873_874()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        ' Two separate ALTERs, one for each column, in the same style as the other steps.
        Datos.Sql(Arregla_Sql("ALTER TABLE CDCTC ADD ENTCDCTC DECIMAL"))
        Datos.Sql(Arregla_Sql("ALTER TABLE CDCTC ADD PAGCDCTC DECIMAL"))

        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates ARC, keyed by the integer CODARC, with room for up to three binary contents per row.
    ''' </summary>
    Public Sub Version_872_873()
        Dim MP_Version As String
        Dim MP_siguien As Integer
        MP_siguien = Val(Mid(MiVersion, 3, 3)) + 1
        MP_Version = Mid(MiVersion, 1, 2) & Format(MP_siguien, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & MP_Version & " " &
               Datos.Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & MP_Version & _
                        ". " & "Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If
        ' The statement uses bracketed SQL Server type names such as varbinary(max), text and
        ' smalldatetime, and still passes through Arregla_Sql like the plain DDL. Each of the
        ' binary columns ARCARC, ARC1ARC and ARC2ARC has its own nullable name and extension
        ' columns. CODARC, FICARC, CLVARC and FECARC are required.
        Datos.Sql(Arregla_Sql("CREATE TABLE [ARC](" &
                              "[CODARC] [int] NOT NULL," &
                             "[FICARC] [varchar](6) NOT NULL," &
                             "[CLVARC] [varchar](25) NOT NULL," &
                             "[ARCARC] [varbinary](max) NULL," &
                             "[NOMARCARC] [varchar](150) NULL," &
                             "[EXTARCARC] [varchar](10) NULL," &
                             "[TXTARC] [text] NULL," &
                             "[FECARC] [smalldatetime] NOT NULL," &
                             "[DOCARC] [char](3) NULL," &
                             "[TIPARC] [char](1) NULL," &
                             "[NUMARC] [int] NULL," &
                             "[FORARC] [char](20) NULL," &
                             "[OBSARC] [char](200) NULL," &
                             "[ARC1ARC] [varbinary](max) NULL," &
                             "[NOMARC1ARC] [varchar](150) NULL," &
                             "[EXTARC1ARC] [varchar](10) NULL," &
                             "[ARC2ARC] [varbinary](max) NULL," &
                             "[NOMARC2ARC] [varchar](150) NULL," &
                             "[EXTARC2ARC] [varchar](10) NULL" &
                               ")"))
        ' As with DF5 and ETXTC, the key is added after the table exists and is built only on
        ' CODARC, so each CODARC value may appear once.
        If SqlServer = True Then
            Datos.Sql("ALTER TABLE [ARC] WITH NOCHECK ADD CONSTRAINT [I_ARC] PRIMARY KEY CLUSTERED ([CODARC]) ON [PRIMARY]")
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_ARC] ON [ARC]([CODARC])")
        End If
        ' ARC is the first change in this chain; after this line MiVersion holds the value
        ' Version_873_874 increments.
        MiVersion = MP_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & MP_Version & "'")
        Abriendo.Text = "Nueva versión " & MP_Version & " actualizada"
        Application.DoEvents()
    End Sub

End Class
