' Each public method moves the stored database schema one version forward. It derives the next
' version from the shared MiVersion, writes an "X"-prefixed copy of the current version into
' VERSION, runs a fixed batch of ALTER, CREATE, INSERT and UPDATE statements through Datos.Sql,
' and then stores the new version in both MiVersion and VERSION. Each step takes its target from
' MiVersion rather than from its own name, so the steps must run one after another in ascending
' order, each starting where the previous one left off. Progress is shown in Abriendo and logged
' through Depura. When Iniciando7 is set, errors inside a batch are skipped, so a partly applied
' or repeated step still reaches the final version write.
Imports Microsoft.VisualBasic

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Drawing.Printing
Imports System.Management
Imports System.Security.Cryptography

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Versiones y softup"

    ''' <summary>
    ''' Adds the decimal columns COM3ART and ALQART to ART, and a one-character AodXxx column to
    ''' each of DRC, DPC, DAC and DFC.
    ''' </summary>
    Public Sub Version_193_194()
        ' Keeps the first two characters and increments the next three as a number. For example,
        ' "AB193" gives "AB", then Val("193") = 193, plus one is 194, and "000" formatting yields
        ' "AB194". Characters after the fifth are dropped. A counter of 999 becomes "1000",
        ' because "000" pads short numbers but never truncates long ones.
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        ' The X-marked old version stays in VERSION until the final UPDATE replaces it, so an
        ' error that leaves the method early leaves VERSION holding that marker. This statement
        ' runs before the Resume Next below, so an exception raised here is not suppressed.
        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        ' The log entry records both versions plus whatever Datos_Catalogo_Usuario returns.
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        ' DoEvents lets the label repaint and the wait cursor appear before the blocking SQL
        ' statements run.
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        ' Errors are ignored from here on only when Iniciando7 is True, so a statement that fails
        ' (for instance, adding a column that already exists) does not stop the batch. Otherwise
        ' the first failure leaves the method, and the MiVersion update and the final VERSION
        ' write are skipped.
        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE ART ADD COM3ART DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE ART ADD ALQART DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE DRC ADD AodDrc CHAR(1)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DPC ADD AodDpc CHAR(1)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DAC ADD AodDac CHAR(1)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DFC ADD AodDfc CHAR(1)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' MiVersion is updated before the final write so that the next step in the chain computes
        ' its target from the new value. It advances even if statements were skipped under Resume
        ' Next.
        MiVersion = MiVersionNueva

        ' Overwrites the X marker, which marks this step as complete in the database.
        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds CLIART, FAC1CFP, a MEMO column AVIVEI and the Com3Xxx decimals on the four detail
    ''' tables, then widens the email columns of five tables.
    ''' </summary>
    Public Sub Version_192_193()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE ART ADD CLIART INT" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE CFP ADD FAC1CFP DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE VEI ADD AVIVEI MEMO" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE DRC ADD Com3Drc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DPC ADD Com3Dpc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DAC ADD Com3Dac DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DFC ADD Com3Dfc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' Only AGE, CLI, DIE, PRO and DIP are widened to CHAR(50). The EMACLP and EMAPRP columns
        ' created in Version_184_185 remain CHAR(40).
        SQL = "ALTER TABLE AGE ALTER COLUMN EMAAGE CHAR(50)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE CLI ALTER COLUMN EMACLI CHAR(50)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DIE ALTER COLUMN EMADIE CHAR(50)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE PRO ALTER COLUMN EMAPRO CHAR(50)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DIP ALTER COLUMN EMADIP CHAR(50)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a GESTCRC flag to CRC and a PVP price column to DF1 and DF2, then backfills all three
    ''' for existing rows.
    ''' </summary>
    Public Sub Version_191_192()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE CRC ADD GESTCRC INT" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        ' Backfills the new column with 0 so existing CRC rows do not keep a NULL.
        SQL = "UPDATE CRC SET GESTCRC = 0" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE DF1 ADD PVPDF1 DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DF2 ADD PVPDF2 DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        ' A comma-joined, multi-table UPDATE copies each article's PV1ART into every DF1 row whose
        ' CODDF1 matches CODART. Rows with no matching article keep a NULL price. The next line
        ' does the same for DF2.
        SQL = "UPDATE DF1,ART SET PVPDF1 = PV1ART WHERE CODDF1 = CODART" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "UPDATE DF2,ART SET PVPDF2 = PV1ART WHERE CODDF2 = CODART" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds an integer CANDDCTC column to DDCTC.
    ''' </summary>
    Public Sub Version_190_191()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE DDCTC ADD CANDDCTC INT" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a decimal RetenXxx column to each of the four header tables Crc, Cpc, Cac and Cfc.
    ''' </summary>
    Public Sub Version_189_190()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE Crc ADD RetenCrc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE Cpc ADD RetenCpc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE Cac ADD RetenCac DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE Cfc ADD RetenCfc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds FECCANCRC to CRC and replaces the two CDCTC columns added in Version_187_188 with
    ''' SUMAPCDCTC and IMPOPCDCTC.
    ''' </summary>
    Public Sub Version_188_189()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE CRC ADD FECCANCRC DATE" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' Dropping the columns discards any values they held. When Iniciando7 is True and a column
        ' is already absent, the DROP fails and is skipped.
        SQL = "ALTER TABLE CDCTC DROP COLUMN SUMPORCDCTC" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE CDCTC DROP COLUMN IMPPORCDCTC" : Datos.Sql(Arregla_Sql(SQL), "", False, True)


        ' The replacement columns keep the same types as the ones dropped above: a one-character
        ' flag and a decimal.
        SQL = "ALTER TABLE CDCTC ADD SUMAPCDCTC CHAR(1)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE CDCTC ADD IMPOPCDCTC DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds an OriXxx decimal to the four detail tables and two columns to CDCTC.
    ''' </summary>
    Public Sub Version_187_188()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE DRC ADD OriDrc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DPC ADD OriDpc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DAC ADD OriDac DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DFC ADD OriDfc DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)


        ' Version_188_189 drops these two columns again, so running the whole chain leaves neither
        ' in place.
        SQL = "ALTER TABLE CDCTC ADD SUMPORCDCTC CHAR(1)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE CDCTC ADD IMPPORCDCTC DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Changes only rows of the PAR parameter table, with no schema change: it adds two parameters
    ''' and removes one.
    ''' </summary>
    Public Sub Version_186_187()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Inserts defaults for USUPAR 'XTODOS', with VISCOM defaulting to '1'. These statements,
        ' like the index creations in Version_184_185, go straight to Datos.Sql without passing
        ' through Arregla_Sql.
        SQL = "INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('LISTPVSN','XTODOS','S','Listar ticket al finalizar (S/N)')" : Datos.Sql(SQL, "", False, True)
        SQL = "INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('VISCOM','XTODOS','1','Puerto Comm del visor')" : Datos.Sql(SQL, "", False, True)
        ' The DELETE has no USUPAR filter, so it removes LISTPVAUT for every user.
        SQL = "DELETE FROM PAR WHERE CODPAR = 'LISTPVAUT'" : Datos.Sql(SQL, "", False, True)

        MiVersion = MiVersionNueva


        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a single decimal column, COSCFA, to CFA.
    ''' </summary>
    Public Sub Version_185_186()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE CFA ADD COSCFA DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds an Lo1Xxx CHAR(15) column to the four detail tables and UPCARL to ARL, and creates two
    ''' new contact tables, CLP and PRP, each with a unique index.
    ''' </summary>
    Public Sub Version_184_185()
        Dim MiVersionNueva As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")

        Dim SQL As String = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        SQL = "ALTER TABLE DRC ADD Lo1Drc CHAR(15)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DPC ADD Lo1Dpc CHAR(15)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DAC ADD Lo1Dac CHAR(15)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DFC ADD Lo1Dfc CHAR(15)" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE ARL ADD UPCARL DECIMAL" : Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' CLP holds contact rows (person, position, department, three phones, notes, email),
        ' identified by the pair CLICLP and CODCLP. CLICLP is DECIMAL and CODCLP is INT.
        SQL = "CREATE TABLE CLP ( CLICLP DECIMAL, " & _
            " CODCLP INT, " & _
            " PERCLP CHAR(40) , " & _
            " CARCLP CHAR(40) , " & _
            " DEPCLP CHAR(40) , " & _
            " TE1CLP CHAR(15) , " & _
            " TE2CLP CHAR(15) , " & _
            " TE3CLP CHAR(15) , " & _
            " OBSCLP MEMO , " & _
            " EMACLP CHAR(40) )  "
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' The unique index allows each (CLICLP, CODCLP) pair at most once, and it must be created
        ' after the table exists.
        SQL = "CREATE UNIQUE INDEX [I_CLP] ON [CLP]([CLICLP],[CODCLP])"
        Datos.Sql(SQL, "", False, True)

        ' PRP mirrors CLP column for column, with the PRO prefix in place of CLI on its first key
        ' column.
        SQL = "CREATE TABLE PRP ( PROPRP DECIMAL, " & _
            " CODPRP INT, " & _
            " PERPRP CHAR(40) , " & _
            " CARPRP CHAR(40) , " & _
            " DEPPRP CHAR(40) , " & _
            " TE1PRP CHAR(15) , " & _
            " TE2PRP CHAR(15) , " & _
            " TE3PRP CHAR(15) , " & _
            " OBSPRP MEMO , " & _
            " EMAPRP CHAR(40) )  "
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' This index enforces the same single-occurrence rule on (PROPRP, CODPRP) that I_CLP
        ' enforces on CLP.
        SQL = "CREATE UNIQUE INDEX [I_PRP] ON [PRP]([PROPRP],[CODPRP])"
        Datos.Sql(SQL, "", False, True)

        MiVersion = MiVersionNueva

        SQL = "UPDATE VERSION SET VER = '" & MiVersionNueva & "'" : Datos.Sql(SQL, "", False, True)

        ' The label is reset without the catalog prefix, so the next step's own status text
        ' replaces this one.
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

#End Region


End Class
