' Brings the database schema up one step at a time from version 1088 to 1098, with one Sub per
' step that adds columns, tables or defaults and then records the new version number. Every Sub
' follows the same sequence: it derives the next version from the in-memory MiVersion, stores the
' current version prefixed with "X" in the VERSION table, logs the step and shows progress on
' Abriendo, and runs its DDL through Datos.Sql. Only after that does it write the plain new
' version back. MiVersion is the shared state, so each Sub computes the correct step only when
' MiVersion already holds that Sub's starting version. Several Subs also branch on SqlServer to
' pick engine-specific column types and defaults.
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Management
Imports System.Security
Imports System.Runtime.InteropServices 'Para el open dialog cuadrado
Imports System.Security.Cryptography

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds twenty nullable INT columns, SS01DDCTC through SS20DDCTC, to DDCTC, and refreshes the
    ''' views only under the condition below.
    ''' </summary>
    Sub Version_1097_1098()
        Dim ultimo As String
        Dim W As Integer
        ' Characters 3 to 6 of MiVersion are read as a number and incremented, then the first two
        ' characters are kept and the number is re-padded to four digits. A value whose characters
        ' 3 to 6 are "1097" becomes the same prefix followed by "1098".
        W = Val(Mid(MiVersion, 3, 4)) + 1
        ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        ' Stores the starting version with an "X" prefix. If any later step raises an error out of
        ' this Sub, the table keeps this X-marked value, because the clean version is written only
        ' at the end.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' The single-line If turns on Resume Next only while Iniciando7 is true, and it stays on
        ' for the rest of the Sub. In that mode, a failing ALTER, such as one adding a column that
        ' already exists, is skipped and the version still advances. Otherwise the first error
        ' leaves the Sub before MiVersion or VERSION is updated.
        If Iniciando7 Then On Error Resume Next 'si está iniciando

        Dim St As String
        ' Each column is added in its own statement, so with Resume Next active, one failure does
        ' not prevent the remaining columns from being added.
        St = "ALTER TABLE DDCTC ADD SS01DDCTC INT"
        Datos.Sql(Arregla_Sql(St))

        St = "ALTER TABLE DDCTC ADD SS02DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS03DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS04DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS05DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS06DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS07DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS08DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS09DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS10DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS11DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS12DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS13DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS14DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS15DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS16DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS17DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS18DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS19DDCTC INT"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DDCTC ADD SS20DDCTC INT"
        Datos.Sql(Arregla_Sql(St))

        ' Unlike the other steps that rebuild views, this one rebuilds them only when
        ' Empresa("TYCLOYBE") or Glo_Tallas is true.
        If Empresa("TYCLOYBE") Or Glo_Tallas Then Views() 'Actualiza los VIEWs

        ' MiVersion is updated in memory before the database write, so any code that runs next
        ' sees the new version as its starting point.
        MiVersion = ultimo
        ' The clean version overwrites the X-marked value written at the start, which marks this
        ' step as finished.
        Datos.Sql("UPDATE VERSION SET VER = '" & ultimo & "'")
        Abriendo.Text = "Nueva versión " & ultimo & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates the DPPPREP table on SQL Server only, adds two date columns to POR with
    ''' engine-specific definitions, and adds FABSNDDCTC to DDCTC.
    ''' </summary>
    Sub Version_1096_1097()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando
        Dim St As String

        ' On the non-SQL Server engine neither the table nor its key is created, and nothing else
        ' in this Sub creates it there.
        If SqlServer Then
            St = "CREATE TABLE [DPPPREP](" _
                    & " [DOCDPPPREP] [char](3) NOT NULL," _
                    & " [TIPDPPPREP] [char](1) NOT NULL," _
                    & " [NUMDPPPREP] [int] NOT NULL," _
                    & " [LINDPPPREP] [int] NOT NULL," _
                    & " [FECDPPPREP] [smalldatetime] NOT NULL," _
                    & " [HORDPPPREP] [decimal](19, 6) NOT NULL," _
                    & " [ARTDPPPREP] [varchar](15) NOT NULL," _
                    & " [ALMDPPPREP] [int] NOT NULL," _
                    & " [LOTDPPPREP] [varchar](50) NOT NULL," _
                    & " [CAJDPPPREP] [int] NOT NULL," _
                    & " [CANDPPPREP] [decimal](19, 6) NOT NULL," _
                    & " [PESDPPPREP] [decimal](19, 6) NOT NULL," _
                    & " [USUDPPPREP] [char](10) NOT NULL," _
                    & " [UCADPPPREP] [decimal](18, 0) NULL," _
                    & " [ESTDPPPREP] [char](1) NOT NULL," _
                    & " [CA1DPPPREP] [decimal](19, 6) NOT NULL," _
                    & " [PE1DPPPREP] [decimal](19, 6) NOT NULL," _
                    & " [LLLDPPPREP] [int] NOT NULL," _
                    & " [OBSDPPPREP] [varchar](10) NULL" _
                    & " )"
            Datos.Sql(Arregla_Sql(St))
            ' The primary key spans DOCDPPPREP, TIPDPPPREP, NUMDPPPREP and LINDPPPREP, so each
            ' line number is unique within one document, type and number. This statement is sent
            ' directly rather than through Arregla_Sql.
            Datos.Sql("ALTER TABLE [DPPPREP] WITH NOCHECK ADD" _
                & " CONSTRAINT [I_DPPPREP] PRIMARY KEY CLUSTERED ([DOCDPPPREP],[TIPDPPPREP],[NUMDPPPREP],[LINDPPPREP]) ON [PRIMARY]")
        End If

        ' SQL Server gets NOT NULL columns with defaults, which fills existing POR rows with those
        ' two fixed dates. The other engine gets plain nullable DATE columns with no default, so
        ' existing rows are left without a value.
        If SqlServer Then
            St = "ALTER TABLE POR ADD FEIPOR DATE NOT NULL DEFAULT '01-01-1900'"
            Datos.Sql(Arregla_Sql(St))
            St = "ALTER TABLE POR ADD FEFPOR DATE NOT NULL DEFAULT '20501231'"
            Datos.Sql(Arregla_Sql(St))
        Else
            St = "ALTER TABLE POR ADD FEIPOR DATE"
            Datos.Sql(Arregla_Sql(St))
            St = "ALTER TABLE POR ADD FEFPOR DATE"
            Datos.Sql(Arregla_Sql(St))
        End If

        ' Because the column is NOT NULL with DEFAULT 'S', existing DDCTC rows start at 'S'. The
        ' same statement runs on both engines.
        St = "ALTER TABLE DDCTC ADD FABSNDDCTC CHAR(1) NOT NULL DEFAULT 'S'"
        Datos.Sql(Arregla_Sql(St))

        ' Views are rebuilt after the schema changes so that they can use the new columns.
        Views() 'Actualiza los VIEWs

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds ISNCMO and an image column IMACMO to CMO, then rebuilds the views.
    ''' </summary>
    Sub Version_1095_1096()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando
        Dim St As String
        St = "ALTER TABLE CMO ADD ISNCMO CHAR(1)"
        Datos.Sql(Arregla_Sql(St))

        ' The image column is IMAGE on SQL Server and OLEOBJECT on the other engine.
        If SqlServer Then
            St = "ALTER TABLE CMO ADD IMACMO IMAGE"
            Datos.Sql(Arregla_Sql(St))
        Else
            St = "ALTER TABLE CMO ADD IMACMO OLEOBJECT"
            Datos.Sql(Arregla_Sql(St))
        End If

        Views() 'Actualiza los VIEWs

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds three DECIMAL columns to DF2, moves some existing ORIDF2 values into ORIPESDF2 on SQL
    ''' Server, rebuilds the views and then calls Version7.Recalcula_PSC_PSP.
    ''' </summary>
    Sub Version_1094_1095()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando
        Dim St As String
        ' Both columns must exist before the UPDATE statements below, which read and write
        ' ORIPESDF2.
        St = "ALTER TABLE DF2 ADD ORISDF2 DECIMAL"
        Datos.Sql(Arregla_Sql(St))

        St = "ALTER TABLE DF2 ADD ORIPESDF2 DECIMAL"
        Datos.Sql(Arregla_Sql(St))

        ' Copies ORIDF2 into ORIPESDF2 only for DF2 lines whose CFA header has ESTCFA = 'P' and
        ' whose article has KOUART = 'K', and only where ORIPESDF2 is null or zero. Example: a row
        ' with ORIDF2 = 5 and ORIPESDF2 null ends with ORIPESDF2 = 5.
        If SqlServer Then
            Datos.Sql("UPDATE DF2 SET ORIPESDF2 = ORIDF2 FROM DF2" _
                    & " INNER JOIN CFA ON DOCDF2 = DOCCFA AND TIPDF2 = TIPCFA AND CFADF2 = NUMCFA" _
                    & " INNER JOIN ART ON CODART = CODDF2 WHERE ESTCFA = 'P' AND KOUART = 'K'" _
                    & " AND ISNULL(ORIPESDF2,0) = 0")

            ' This must run after the copy. Running it first would zero ORIDF2 before the value
            ' was copied. It clears ORIDF2 only where ORIPESDF2 is now non-zero, so the row in the
            ' example ends with ORIDF2 = 0, while a row whose ORIDF2 was 0 keeps both columns at
            ' 0.
            Datos.Sql("UPDATE DF2 SET ORIDF2 = 0 FROM DF2" _
               & " INNER JOIN CFA ON DOCDF2 = DOCCFA AND TIPDF2 = TIPCFA AND CFADF2 = NUMCFA" _
               & " INNER JOIN ART ON CODART = CODDF2 WHERE ESTCFA = 'P' AND KOUART = 'K'" _
               & " AND ISNULL(ORIPESDF2,0) <> 0")
        End If

        ' This column is added after the data move and is left empty by this Sub.
        St = "ALTER TABLE DF2 ADD ORIPESSDF2 DECIMAL"
        Datos.Sql(Arregla_Sql(St))

        Views() 'Actualiza los VIEWs

        ' Recalcula_PSC_PSP runs after the views are rebuilt and before the new version is
        ' recorded, so any failure inside it leaves VERSION X-marked unless Resume Next is active.
        Version7.Recalcula_PSC_PSP()

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds the nullable integer column WEBCODCLI to CLI, with no view rebuild.
    ''' </summary>
    Sub Version_1093_1094()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando
        Dim St As String
        St = "ALTER TABLE CLI ADD WEBCODCLI INTEGER"
        Datos.Sql(Arregla_Sql(St))

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds ISNCATFAM and an image column IMACATFAM to CATFAM, following the same engine split used
    ''' for CMO.
    ''' </summary>
    Sub Version_1092_1093()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando

        Dim St As String

        St = "ALTER TABLE CATFAM ADD ISNCATFAM CHAR(1)"
        Datos.Sql(Arregla_Sql(St))

        ' IMAGE is used on SQL Server and OLEOBJECT on the other engine, so the same column name
        ' holds binary data on both.
        If SqlServer Then
            St = "ALTER TABLE CATFAM ADD IMACATFAM IMAGE"
            Datos.Sql(Arregla_Sql(St))
        Else
            St = "ALTER TABLE CATFAM ADD IMACATFAM OLEOBJECT"
            Datos.Sql(Arregla_Sql(St))
        End If

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds EFILATVP to TVP as a one-character NOT NULL column.
    ''' </summary>
    Sub Version_1091_1092()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando

        Dim St As String

        ' DEFAULT 'N' is needed because the column is NOT NULL. Existing TVP rows start with 'N'.
        St = "ALTER TABLE TVP ADD EFILATVP CHAR(1) NOT NULL DEFAULT 'N' "
        Datos.Sql(Arregla_Sql(St))

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds CN8OPE to OPE, and adds DECIMAL columns IN8NOM to NOM and IN8OPE to OPE.
    ''' </summary>
    Sub Version_1090_1091()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando

        Dim St As String

        St = "ALTER TABLE OPE ADD CN8OPE CHAR(10)"
        Datos.Sql(Arregla_Sql(St))

        ' These two statements are built inline, but they go through Arregla_Sql in the same way
        ' as the statements built in St.
        Datos.Sql(Arregla_Sql("ALTER TABLE NOM ADD IN8NOM DECIMAL"))
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD IN8OPE DECIMAL"))

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the integer column PROCMO to CMO.
    ''' </summary>
    Sub Version_1089_1090()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando

        Dim St As String

        St = "ALTER TABLE CMO ADD PROCMO INTEGER"
        Datos.Sql(Arregla_Sql(St))

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds box count and units-per-box columns to DF1, DF2 and DF3, and only a box count to DF5.
    ''' </summary>
    Sub Version_1088_1089()
        Dim Ultimo As String
        Dim W As Integer
        W = Val(Mid(MiVersion, 3, 4)) + 1
        Ultimo = Mid(MiVersion, 1, 2) & Format(W, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & Ultimo & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ultimo & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next 'si está iniciando

        Dim St As String

        ' The columns are nullable with no default, so existing rows start empty rather than at
        ' zero.
        St = "ALTER TABLE DF1 ADD CAJDF1 INTEGER"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DF1 ADD UNICAJDF1 DECIMAL"
        Datos.Sql(Arregla_Sql(St)) ' Cajas y unidades de los albaranes y pedidos

        St = "ALTER TABLE DF2 ADD CAJDF2 INTEGER"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DF2 ADD UNICAJDF2 DECIMAL"
        Datos.Sql(Arregla_Sql(St)) ' Cajas y unidades de las Lineas de los albaranes y pedidos

        St = "ALTER TABLE DF3 ADD CAJDF3 INTEGER"
        Datos.Sql(Arregla_Sql(St))
        St = "ALTER TABLE DF3 ADD UNICAJDF3 DECIMAL"
        Datos.Sql(Arregla_Sql(St)) ' Cajas y unidades de las Lineas de los albaranes y pedidos

        ' DF5 gets only the box column and no units-per-box column.
        St = "ALTER TABLE DF5 ADD CAJDF5 INTEGER"
        Datos.Sql(Arregla_Sql(St)) ' Cajas de las Lineas de los albaranes y pedidos

        MiVersion = Ultimo
        Datos.Sql("UPDATE VERSION SET VER = '" & Ultimo & "'")
        Abriendo.Text = "Nueva versión " & Ultimo & " actualizada"
        Application.DoEvents()
    End Sub

End Class
