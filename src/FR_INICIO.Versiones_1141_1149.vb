' Upgrades the database schema one step at a time, each public Sub moving the stored version
' forward by one. Every step follows the same sequence: derive the next version from MiVersion,
' write an X-prefixed marker into VERSION.VER, log the step and show progress on the Abriendo
' label, run its DDL, then set MiVersion and VER to the new value. Each step only increments
' whatever MiVersion holds and never checks it. The steps must therefore run in ascending order,
' one after another, for the stored numbers to match the method names. Statements go through
' Datos.Sql, many first through Arregla_Sql, and SqlServer gates or switches engine-specific
' statements.
Option Explicit On

Imports System
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Windows.Forms

Partial Public Class FR_INICIO : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the WDPE box columns and fixes a spelling in CFGTRI descriptions.
    ''' </summary>
    Public Sub Version_1148_1149()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Sql As String
        'MODIFICACIONES VERSION 11.49 CON RESPECTO A 11.48
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        ' Nueva keeps the first two characters of MiVersion and appends the incremented four
        ' digits, zero-padded by "0000". A value ending in 1148 becomes the same prefix plus 1149,
        ' and one ending in 0099 becomes the prefix plus 0100. Val gives 0 for non-numeric text,
        ' so that case yields 0001.
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        ' The X prefix marks the stored version as being mid-upgrade. The final UPDATE replaces it
        ' with Nueva, so the marker stays only if the method stops before that point.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Only when Iniciando7 is set does a failing statement get skipped, such as adding a
        ' column that already exists. Otherwise the error reaches the caller before MiVersion and
        ' VER move on. The marker update above runs before this handler is installed.
        If Iniciando7 Then On Error Resume Next
        ' There is no WHERE clause, so every CFGTRI row has 'CORRIJE' replaced by 'CORRIGE'.
        ' REPLACE works on the column cast to VARCHAR(8000), and that result is written back.
        Datos.Sql("UPDATE CFGTRI SET DESCFGTRI = REPLACE(CAST (DESCFGTRI AS VARCHAR(8000)), 'CORRIJE', 'CORRIGE')", "", False, True)
        Sql = "ALTER TABLE WDPE ADD CAJWDPE INTEGER"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE WDPE ADD UNICAJWDPE DECIMAL"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            ' Views are rebuilt only on SQL Server and only when WDPE has at least one row. The
            ' count comes back as the single cell of the first table.
            If Datos.Sel("SELECT COUNT(*) FROM WDPE", "").Tables(0).Rows(0).Item(0) > 0 Then
                Version8.Views()
            End If
        End If
        ' MiVersion is updated in memory before the table, so the next step in the chain
        ' increments from Nueva.
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds twenty numbered decimal columns to DIEMODE.
    ''' </summary>
    Public Sub Version_1147_1148()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Sql As String
        Dim c As Short
        'MODIFICACIONES VERSION 11.48 CON RESPECTO A 11.47
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Format(c, "00") pads the counter, so the loop adds X01DIEMODE through X20DIEMODE in that
        ' order.
        For c = 1 To 20
            Sql = "ALTER TABLE DIEMODE ADD X" & Format(c, "00") & "DIEMODE DECIMAL"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Next
        ' Views are rebuilt here only when either size flag is on, whatever the engine.
        If Glo_Tallas Or Glo_TallasTPV Then
            Version8.Views()
        End If
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens several name columns to VARCHAR(35). When DPP has F_PESBDPP, it also adds second-unit
    ''' columns to four document line tables.
    ''' </summary>
    Public Sub Version_1146_1147()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Sql As String
        Dim Tab As DataSet
        'MODIFICACIONES VERSION 11.47 CON RESPECTO A 11.46
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' These ALTER COLUMN statements go to Datos.Sql directly, without Arregla_Sql.
        Datos.Sql("ALTER TABLE CLI ALTER COLUMN PROCLI VARCHAR(35)")
        Datos.Sql("ALTER TABLE DIE ALTER COLUMN PREDIE VARCHAR(35)")
        Datos.Sql("ALTER TABLE FAUCLI ALTER COLUMN PROCLI VARCHAR(35)")
        Datos.Sql("ALTER TABLE FAUDIE ALTER COLUMN PREDIE VARCHAR(35)")
        Datos.Sql("ALTER TABLE PRO ALTER COLUMN PROPRO VARCHAR(35)")
        Datos.Sql("ALTER TABLE DIP ALTER COLUMN PREDIP VARCHAR(35)")
        Datos.Sql("ALTER TABLE FAUPRO ALTER COLUMN PROPRO VARCHAR(35)")
        Datos.Sql("ALTER TABLE FAUDIP ALTER COLUMN PREDIP VARCHAR(35)")
        Datos.Sql("ALTER TABLE CCO ALTER COLUMN PROCCO VARCHAR(35)")
        Datos.Sql("ALTER TABLE CPO ALTER COLUMN PROCPO VARCHAR(35)")
        Datos.Sql("ALTER TABLE ETI ALTER COLUMN PROETI VARCHAR(35)")
        Datos.Sql("ALTER TABLE ETIEAN ALTER COLUMN PROETI VARCHAR(35)")
        Datos.Sql("ALTER TABLE COND ALTER COLUMN PRVCOND VARCHAR(35)")
        Datos.Sql("ALTER TABLE ETIP ALTER COLUMN PRVETIP VARCHAR(35)")
        ' WHERE 1=0 returns no rows but still fills the column schema, which is enough to test
        ' whether a column exists.
        Tab = Datos.Sel("SELECT * FROM DPP WHERE 1=0")
        ' IndexOf returns -1 when the column is absent, so databases whose DPP lacks F_PESBDPP get
        ' none of these columns.
        If Tab.Tables(0).Columns.IndexOf("F_PESBDPP") <> -1 Then
            Sql = "ALTER TABLE DRC ADD A_ENV2DRC VARCHAR(5)"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE DRC ADD A_PENVDRC DECIMAL"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE DRC ADD A_CAN2DRC DECIMAL"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE DPC ADD A_ENV2DPC VARCHAR(5)"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE DPC ADD A_PENVDPC DECIMAL"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE DPC ADD A_CAN2DPC DECIMAL"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE DAC ADD A_CAN2DAC DECIMAL"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE DFC ADD A_CAN2DFC DECIMAL"
            Datos.Sql(Arregla_Sql(Sql))
            ' The view rebuild is nested in the F_PESBDPP check, so it runs only when the columns
            ' were added and the engine is SQL Server.
            If SqlServer Then
                Version8.Views()
            End If
        End If
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds pallet and origin columns to DPP, guarded by the same F_PESBDPP presence test used in
    ''' the next step.
    ''' </summary>
    Public Sub Version_1145_1146()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Tab As DataSet
        'MODIFICACIONES VERSION 11.46 CON RESPECTO A 11.45
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Tab = Datos.Sel("SELECT * FROM DPP WHERE 1=0")
        If Tab.Tables(0).Columns.IndexOf("F_PESBDPP") <> -1 Then
            ' These ADD statements skip Arregla_Sql and use CHAR, DECIMAL and VARCHAR types as
            ' written.
            Datos.Sql("ALTER TABLE DPP ADD F_CPALDPP CHAR(5)")
            Datos.Sql("ALTER TABLE DPP ADD F_NPALDPP DECIMAL")
            Datos.Sql("ALTER TABLE DPP ADD F_ORIDPP VARCHAR(50)")
            If SqlServer Then
                Version8.Views()
            End If
        End If
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a DISCLICPO column to CPO and text and flag columns to HCLI, then rebuilds views.
    ''' </summary>
    Public Sub Version_1144_1145()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Sql As String
        'MODIFICACIONES VERSION 11.45 CON RESPECTO A 11.44
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql = "ALTER TABLE CPO ADD DISCLICPO DECIMAL"
        Datos.Sql(Arregla_Sql(Sql))
        ' MEMO is written as the type here, and each statement passes through Arregla_Sql before
        ' it runs.
        Sql = "ALTER TABLE HCLI ADD ACCHCLI MEMO"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE HCLI ADD SEGCORHCLI MEMO"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE HCLI ADD EFISNHCLI CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE HCLI ADD ACCSNHCLI CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql))
        Sql = "ALTER TABLE HCLI ADD SEGPREHCLI MEMO"
        Datos.Sql(Arregla_Sql(Sql))
        ' Unlike the neighbouring steps, this view rebuild has no engine or data condition.
        Version8.Views()
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds web columns to PRO and a quantity column to WDPE.
    ''' </summary>
    Public Sub Version_1143_1144()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Sql As String
        'MODIFICACIONES VERSION 11.44 CON RESPECTO A 11.43
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The PRO columns are added only when Se_Sustituye_Tabla("PRO") returns False.
        If Se_Sustituye_Tabla("PRO") = False Then
            Sql = "ALTER TABLE PRO ADD WEBPASPRO CHAR(10)"
            Datos.Sql(Arregla_Sql(Sql))
            Sql = "ALTER TABLE PRO ADD WEBFRMPRO CHAR(10)"
            Datos.Sql(Arregla_Sql(Sql))
        End If
        ' This column is outside the PRO condition, so it is added in every case.
        Sql = "ALTER TABLE WDPE ADD CANSERWDPE DECIMAL"
        Datos.Sql(Arregla_Sql(Sql))
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the COBAGE header table and the DOBAGE line table, each with a unique key.
    ''' </summary>
    Public Sub Version_1142_1143()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Sql As String
        'MODIFICACIONES VERSION 11.43 CON RESPECTO A 11.42
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' COBAGE is keyed on NUMCOBAGE alone, and the table is created through Arregla_Sql.
        Sql = "CREATE TABLE COBAGE ( NUMCOBAGE INTEGER NOT NULL ,  AGECOBAGE INTEGER NOT NULL , FECCOBAGE DATE NOT NULL , OBSCOBAGE TEXT )"
        Datos.Sql(Arregla_Sql(Sql))
        ' SQL Server gets a clustered primary key added WITH NOCHECK. Other engines get a unique
        ' index with the same name and columns.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [COBAGE] WITH NOCHECK ADD CONSTRAINT [I_COBAGE] PRIMARY KEY CLUSTERED ([NUMCOBAGE]) ON [PRIMARY]")
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_COBAGE] ON [COBAGE]([NUMCOBAGE])")
        End If
        ' DOBAGE lines are identified by the pair NUMDOBAGE and LINDOBAGE, so line numbers repeat
        ' across different NUMDOBAGE values.
        Sql = "CREATE TABLE DOBAGE ( NUMDOBAGE INTEGER NOT NULL ,  LINDOBAGE INTEGER NOT NULL ,  PRODOBAGE INTEGER NOT NULL ,  NOMDOBAGE VARCHAR(50) ,  CLIDOBAGE INTEGER NOT NULL ,  DIEDOBAGE INTEGER NOT NULL ,  DDIDOBAGE VARCHAR(50) , ENVDOBAGE CHAR(2) ,  NENVDOBAGE VARCHAR(100) ,  ARTEDOBAGE VARCHAR(15) NOT NULL , DESEDOBAGE VARCHAR(65) , FAMEDOBAGE INTEGER NOT NULL , NFAMDOBAGE VARCHAR(65) , OBJDOBAGE DECIMAL , OBJADOBAGE DECIMAL , CAJEDOBAGE DECIMAL , UNIEDOBAGE DECIMAL , CANEDOBAGE DECIMAL , PESEDOBAGE DECIMAL , COSEDOBAGE DECIMAL , PREEDOBAGE DECIMAL , PREFDOBAGE DECIMAL , ROTDOBAGE CHAR(1) ,  ESTDOBAGE CHAR(1) ,  CRCPDOBAGE INTEGER )"
        Datos.Sql(Arregla_Sql(Sql))
        ' The same engine split as for COBAGE applies here, now over the two-column key.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [DOBAGE] WITH NOCHECK ADD CONSTRAINT [I_DOBAGE] PRIMARY KEY CLUSTERED ([NUMDOBAGE],[LINDOBAGE]) ON [PRIMARY]")
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_DOBAGE] ON [DOBAGE]([NUMDOBAGE],[LINDOBAGE])")
        End If
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Replaces the FN_PESO_CAJA scalar function on SQL Server. Other engines only get the version
    ''' bump.
    ''' </summary>
    Public Sub Version_1141_1142()
        Dim Nueva As String
        Dim Nueva_Entero As Integer
        Dim Sql As String
        'MODIFICACIONES VERSION 11.42 CON RESPECTO A 11.41
        Nueva_Entero = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(Nueva_Entero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            Dim F As String
            F = "FN_PESO_CAJA"
            ' CREATE FUNCTION fails if the name exists, so any scalar function (SYSOBJECTS type
            ' 'FN') with this name is dropped first.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & F & "' AND TYPE = 'FN') DROP FUNCTION " & F & " ")
            ' The function takes an article, lot and warehouse, and as created it returns 0 for
            ' any arguments. WITH ENCRYPTION stores its definition in encrypted form.
            Sql = "CREATE FUNCTION " & F & " (@ART VARCHAR(15), @LOT VARCHAR(20), @ALM INTEGER) RETURNS DECIMAL(16,4)  " &
                  "WITH ENCRYPTION AS BEGIN  " &
                  "RETURN 0 " &
                  "END "
            Datos.Sql(Sql)
        End If
        MiVersion = Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'")
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
