' Holds four database upgrade steps for the start-up form, and each one moves the stored schema
' version forward by one. Every step reads the current version from MiVersion and writes an
' X-prefixed copy of it into the VERSION table. It then logs through Depura, shows progress in the
' Abriendo label and runs its DDL statements, mostly through Sql(Arregla_Sql(...)). At the end it
' copies the next version into MiVersion and writes that same value into VERSION. The next number
' is always derived from MiVersion, so the steps must run in sequence, each starting from the
' version the previous call left behind.
Imports System.Data.OleDb
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports WinSCPnet
Imports System.Management
Imports System.Security.Cryptography
Imports AxEPELib
Imports [Select].Pdf
Imports System.Drawing.Printing
Imports System.ServiceProcess
Imports Meltavia.Varios


Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each Version_ method here follows the same template: derive the next version, flag the
    ''' stored one, apply its schema changes, then record the new version. This one adds columns to
    ''' MODE, DDCTC, CORTC and ASDE, drops the twenty F-columns from DDCTC and DORTC, creates DORTE,
    ''' CFGSEM, PIAGA and PIAGT with unique indexes, and deletes matching CFGPRE rows.
    ''' </summary>
    Public Sub Version_151_152()
        Dim MiVersionSiguiente As String
        Dim SiguienteVersion As Integer

        ' Characters 3 to 5 of MiVersion hold the numeric part, and Val stops at the first
        ' non-digit. For example, a version ending in "151" gives Val = 151, plus one is 152, and
        ' Format(152, "000") yields "152", which is appended to the first two characters
        ' unchanged. A result of 10 is padded to "010", while a result of 1000 keeps four digits
        ' and makes the string one character longer.
        SiguienteVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionSiguiente = Mid(MiVersion, 1, 2) & Format(SiguienteVersion, "000")

        ' Marks the stored version with a leading X before any schema change runs. Until the final
        ' UPDATE of this method executes, the VERSION table holds no plain version string, and if
        ' the method stops partway, the X-prefixed value is what remains.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & ". Espere..."
        ' The wait cursor and DoEvents let the form repaint the new label text before the long run
        ' of DDL statements keeps the UI thread busy.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        ' On Error Resume Next takes effect only while Iniciando7 is True. In that case any later
        ' runtime error in this method is skipped and the next statement runs, so a failing
        ' statement, such as adding a column that already exists, does not stop the rest. When
        ' Iniciando7 is False no handler is installed here, so an exception raised by these calls
        ' leaves the method before the new version is recorded.
        If Iniciando7 Then On Error Resume Next

        Dim Sql_Texto As String
        '' ***** CÓDIGO DE ACTUALIZACIÓN AQUÍ *****


        Sql_Texto = "ALTER TABLE MODE ADD MARMODE CHAR(15)" : Sql(Arregla_Sql(Sql_Texto))

        Sql_Texto = "ALTER TABLE DDCTC ADD SERODDCTC CHAR(3)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC ADD NUMODDCTC INT" : Sql(Arregla_Sql(Sql_Texto))

        ' The CORTC columns added here come in pairs of a CHAR(8) value and a DATE (COR/FCR,
        ' CON/FCN, PLA/FPL), plus the one-character ESTCORTC.
        Sql_Texto = "ALTER TABLE CORTC ADD ESTCORTC CHAR(1)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CORTC ADD CORCORTC CHAR(8)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CORTC ADD FCRCORTC DATE" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CORTC ADD CONCORTC CHAR(8)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CORTC ADD FCNCORTC DATE" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CORTC ADD PLACORTC CHAR(8)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CORTC ADD FPLCORTC DATE" : Sql(Arregla_Sql(Sql_Texto))

        ' Removes the twenty INT columns F01 to F20 from DDCTC and, below, from DORTC. DORTC
        ' received these columns when Version_150_151 re-created it, so any values they held are
        ' gone after this step. Each DROP COLUMN is its own statement, so when errors are being
        ' skipped, a column that is already missing only skips its own line.
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F01DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F02DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F03DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F04DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F05DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F06DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F07DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F08DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F09DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F10DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F11DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F12DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F13DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F14DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F15DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F16DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F17DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F18DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F19DDCTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DDCTC DROP COLUMN F20DDCTC" : Sql(Arregla_Sql(Sql_Texto))

        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F01DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F02DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F03DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F04DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F05DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F06DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F07DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F08DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F09DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F10DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F11DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F12DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F13DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F14DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F15DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F16DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F17DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F18DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F19DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DORTC DROP COLUMN F20DORTC" : Sql(Arregla_Sql(Sql_Texto))

        ' DORTE repeats the SER, NUM, LIN, MOD, COL and ALM column shape of the rebuilt DORTC. It
        ' adds a CHAR(2) CLV column and twenty INT columns C01 to C20 in place of the O and F
        ' series.
        Sql_Texto = "CREATE TABLE DORTE ( " &
                    "SERDORTE CHAR(3), " &
                    " NUMDORTE INT, " &
                    " LINDORTE INT, " &
                    " MODDORTE CHAR(15), " &
                    " COLDORTE CHAR(4), " &
                    " ALMDORTE DECIMAL, " &
                    " CLVDORTE CHAR(2), " &
                    " C01DORTE INT, " &
                    " C02DORTE INT, " &
                    " C03DORTE INT, " &
                    " C04DORTE INT, " &
                    " C05DORTE INT, " &
                    " C06DORTE INT, " &
                    " C07DORTE INT, " &
                    " C08DORTE INT, " &
                    " C09DORTE INT, " &
                    " C10DORTE INT, " &
                    " C11DORTE INT, " &
                    " C12DORTE INT, " &
                    " C13DORTE INT, " &
                    " C14DORTE INT, " &
                    " C15DORTE INT, " &
                    " C16DORTE INT, " &
                    " C17DORTE INT, " &
                    " C18DORTE INT, " &
                    " C19DORTE INT, " &
                    " C20DORTE INT" &
                    ") " : Sql(Arregla_Sql(Sql_Texto))
        ' The unique index allows no two DORTE rows to share SERDORTE, NUMDORTE and LINDORTE. This
        ' statement, like the other CREATE INDEX and DELETE calls, goes to Sql directly without
        ' passing through Arregla_Sql.
        Sql("CREATE UNIQUE INDEX [I_DORTE] ON [DORTE]([SERDORTE],[NUMDORTE],[LINDORTE])")


        Sql_Texto = "CREATE TABLE CFGSEM ( " &
                    "CODCFGSEM CHAR(10), " &
                    " DESCFGSEM CHAR(60), " &
                    " CONCFGSEM MEMO, " &
                    " AMACFGSEM DECIMAL, " &
                    " ROJCFGSEM DECIMAL, " &
                    " ACCCFGSEM MEMO, " &
                    " MENCFGSEM CHAR(250)" &
                    ") " : Sql(Arregla_Sql(Sql_Texto))
        ' CODCFGSEM is the only indexed column, so each code can appear only once in CFGSEM.
        Sql("CREATE UNIQUE INDEX [I_CFGSEM] ON [CFGSEM]([CODCFGSEM])")

        Sql_Texto = "ALTER TABLE ASDE ADD NREASDE CHAR(20)" : Sql(Arregla_Sql(Sql_Texto))

        ' Deletes only those CFGPRE rows whose user is 'XTODOS' and whose key and value both match
        ' the given LIKE patterns; all other preference rows are left untouched.
        Sql("DELETE FROM CFGPRE WHERE USUCFGPRE = 'XTODOS' AND CLACFGPRE LIKE 'TXT.M-CO1.ACUMULA.DEFTXT%' AND VALCFGPRE LIKE 'S%'")

        Sql_Texto = "CREATE TABLE PIAGA ( " &
                    "AGEPIAGA DECIMAL, " &
                    " ARTPIAGA CHAR(15), " &
                    " PROPIAGA CHAR(1) " &
                    ") " : Sql(Arregla_Sql(Sql_Texto))
        ' PIAGA and PIAGT both have a DECIMAL AGE column and a one-character PRO column. Their
        ' indexes make AGEPIAGA with ARTPIAGA, and AGEPIAGT with TICPIAGT, unique pairs.
        Sql("CREATE UNIQUE INDEX [I_PIAGA] ON [PIAGA]([AGEPIAGA],[ARTPIAGA])")

        Sql_Texto = "CREATE TABLE PIAGT ( " &
                    "AGEPIAGT DECIMAL, " &
                    " TICPIAGT DECIMAL, " &
                    " PROPIAGT CHAR(1) " &
                    ") " : Sql(Arregla_Sql(Sql_Texto))
        Sql("CREATE UNIQUE INDEX [I_PIAGT] ON [PIAGT]([AGEPIAGT],[TICPIAGT])")

        ' MiVersion is updated before the final write, so a following Version_ call derives its
        ' next number from this step's result.
        MiVersion = MiVersionSiguiente


        ' Overwrites the X-prefixed marker with the plain new version; this is the last database
        ' change of the step.
        Sql("UPDATE VERSION SET VER = '" & MiVersionSiguiente & "'")
        Abriendo.Text = "Nueva versión " & MiVersionSiguiente & " actualizada"
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Reshapes the VA columns of CEN, replaces CORT with a new CORTC table and rebuilds DORTC with
    ''' extra columns. Each new table gets a unique index on its key columns.
    ''' </summary>
    Public Sub Version_150_151()
        Dim MiVersionSiguiente As String
        Dim SiguienteVersion As Integer

        SiguienteVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionSiguiente = Mid(MiVersion, 1, 2) & Format(SiguienteVersion, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next

        Dim Sql_Texto As String
        '' ***** CÓDIGO DE ACTUALIZACIÓN AQUÍ *****


        Sql_Texto = "ALTER TABLE CEN DROP COLUMN VA0CEN" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CEN DROP COLUMN VA1CEN" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CEN DROP COLUMN VA2CEN" : Sql(Arregla_Sql(Sql_Texto))

        ' Together with the three drops above, this re-adds VA0CEN and VA1CEN with the same types
        ' Version_148_149 gave them, turns VA2CEN from DECIMAL into CHAR(3) and adds VA3CEN as
        ' DECIMAL. Dropping first is what allows the type change, and any data held in the three
        ' columns is discarded.
        Sql_Texto = "ALTER TABLE CEN ADD VA0CEN CHAR(3)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CEN ADD VA1CEN CHAR(1)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CEN ADD VA2CEN CHAR(3)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CEN ADD VA3CEN DECIMAL" : Sql(Arregla_Sql(Sql_Texto))


        ' The old CORT table is dropped and a differently named CORTC is created. No rows are
        ' copied across, so CORT's data does not survive this step.
        Sql_Texto = "DROP TABLE CORT" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "CREATE TABLE CORTC ( " &
                    "SERCORTC CHAR(3), " &
                    " NUMCORTC INT, " &
                    " FEICORTC DATE, " &
                    " FEFCORTC DATE, " &
                    " OBSCORTC MEMO " &
                    ") " : Sql(Arregla_Sql(Sql_Texto))
        Sql("CREATE UNIQUE INDEX [I_CORTC] ON [CORTC]([SERCORTC],[NUMCORTC])")

        ' DORTC is dropped and rebuilt rather than altered, so existing rows are lost. Compared
        ' with the layout from Version_149_150, it gains MODDORTC, COLDORTC, ALMDORTC and
        ' SERPDORTC, and Version_151_152 later removes its F01 to F20 columns again.
        Sql_Texto = "DROP TABLE DORTC" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "CREATE TABLE DORTC ( " &
                    "SERDORTC CHAR(3), " &
                    " NUMDORTC INT, " &
                    " LINDORTC INT, " &
                    " MODDORTC CHAR(15), " &
                    " COLDORTC CHAR(4), " &
                    " ALMDORTC DECIMAL, " &
                    " DOCPDORTC CHAR(3), " &
                    " TIPPDORTC CHAR(1), " &
                    " SERPDORTC CHAR(3), " &
                    " NUMPDORTC INT, " &
                    " LINPDORTC INT, " &
                    " O01DORTC INT, " &
                    " O02DORTC INT, " &
                    " O03DORTC INT, " &
                    " O04DORTC INT, " &
                    " O05DORTC INT, " &
                    " O06DORTC INT, " &
                    " O07DORTC INT, " &
                    " O08DORTC INT, " &
                    " O09DORTC INT, " &
                    " O10DORTC INT, " &
                    " O11DORTC INT, " &
                    " O12DORTC INT, " &
                    " O13DORTC INT, " &
                    " O14DORTC INT, " &
                    " O15DORTC INT, " &
                    " O16DORTC INT, " &
                    " O17DORTC INT, " &
                    " O18DORTC INT, " &
                    " O19DORTC INT, " &
                    " O20DORTC INT, " &
                    " F01DORTC INT, " &
                    " F02DORTC INT, " &
                    " F03DORTC INT, " &
                    " F04DORTC INT, " &
                    " F05DORTC INT, " &
                    " F06DORTC INT, " &
                    " F07DORTC INT, " &
                    " F08DORTC INT, " &
                    " F09DORTC INT, " &
                    " F10DORTC INT, " &
                    " F11DORTC INT, " &
                    " F12DORTC INT, " &
                    " F13DORTC INT, " &
                    " F14DORTC INT, " &
                    " F15DORTC INT, " &
                    " F16DORTC INT, " &
                    " F17DORTC INT, " &
                    " F18DORTC INT, " &
                    " F19DORTC INT, " &
                    " F20DORTC INT" &
                    ") " : Sql(Arregla_Sql(Sql_Texto))
        ' The index can only be created after the table exists. When errors are being skipped and
        ' the CREATE TABLE above failed, this statement fails too and is passed over.
        Sql("CREATE UNIQUE INDEX [I_DORTC] ON [DORTC]([SERDORTC],[NUMDORTC],[LINDORTC])")


        MiVersion = MiVersionSiguiente


        Sql("UPDATE VERSION SET VER = '" & MiVersionSiguiente & "'")
        Abriendo.Text = "Nueva versión " & MiVersionSiguiente & " actualizada"
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Rebuilds DORTC from scratch with INT columns O01 to O20 and F01 to F20, and adds a DECIMAL
    ''' total column to DDCTC.
    ''' </summary>
    Public Sub Version_149_150()
        Dim MiVersionSiguiente As String
        Dim SiguienteVersion As Integer

        SiguienteVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionSiguiente = Mid(MiVersion, 1, 2) & Format(SiguienteVersion, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next


        Dim Sql_Texto As String

        '' ***** CÓDIGO DE ACTUALIZACIÓN AQUÍ *****


        Sql_Texto = "DROP TABLE DORTC" : Sql(Arregla_Sql(Sql_Texto))
        ' The DROP just above runs first so that this CREATE does not collide with an existing
        ' DORTC. On a database without DORTC, the DROP is the statement that errors instead.
        Sql_Texto = "CREATE TABLE DORTC ( " &
                    "SERDORTC CHAR(3), " &
                    " NUMDORTC INT, " &
                    " LINDORTC INT, " &
                    " DOCPDORTC CHAR(3), " &
                    " TIPPDORTC CHAR(1), " &
                    " NUMPDORTC INT, " &
                    " LINPDORTC INT, " &
                    " O01DORTC INT, " &
                    " O02DORTC INT, " &
                    " O03DORTC INT, " &
                    " O04DORTC INT, " &
                    " O05DORTC INT, " &
                    " O06DORTC INT, " &
                    " O07DORTC INT, " &
                    " O08DORTC INT, " &
                    " O09DORTC INT, " &
                    " O10DORTC INT, " &
                    " O11DORTC INT, " &
                    " O12DORTC INT, " &
                    " O13DORTC INT, " &
                    " O14DORTC INT, " &
                    " O15DORTC INT, " &
                    " O16DORTC INT, " &
                    " O17DORTC INT, " &
                    " O18DORTC INT, " &
                    " O19DORTC INT, " &
                    " O20DORTC INT, " &
                    " F01DORTC INT, " &
                    " F02DORTC INT, " &
                    " F03DORTC INT, " &
                    " F04DORTC INT, " &
                    " F05DORTC INT, " &
                    " F06DORTC INT, " &
                    " F07DORTC INT, " &
                    " F08DORTC INT, " &
                    " F09DORTC INT, " &
                    " F10DORTC INT, " &
                    " F11DORTC INT, " &
                    " F12DORTC INT, " &
                    " F13DORTC INT, " &
                    " F14DORTC INT, " &
                    " F15DORTC INT, " &
                    " F16DORTC INT, " &
                    " F17DORTC INT, " &
                    " F18DORTC INT, " &
                    " F19DORTC INT, " &
                    " F20DORTC INT" &
                    ") " : Sql(Arregla_Sql(Sql_Texto))
        ' The index is unique on SERDORTC, NUMDORTC and LINDORTC, the same key that
        ' Version_150_151 recreates for the wider DORTC.
        Sql("CREATE UNIQUE INDEX [I_DORTC] ON [DORTC]([SERDORTC],[NUMDORTC],[LINDORTC])")

        ' Only DDCTC gains a column here; TOTDDCTC starts empty on existing rows.
        Sql_Texto = "ALTER TABLE DDCTC ADD TOTDDCTC DECIMAL" : Sql(Arregla_Sql(Sql_Texto))


        MiVersion = MiVersionSiguiente


        Sql("UPDATE VERSION SET VER = '" & MiVersionSiguiente & "'")
        Abriendo.Text = "Nueva versión " & MiVersionSiguiente & " actualizada"
        Application.DoEvents()


    End Sub

    ''' <summary>
    ''' Adds a date column to CDCTC, three VA columns to CEN, and extra columns to DEN, CESCO and
    ''' DESCO. Every change is a plain ADD, with no drops or new tables.
    ''' </summary>
    Public Sub Version_148_149()

        Dim MiVersionSiguiente As String

        Dim SiguienteVersion As Integer

        ' The same derivation as in the other steps: characters 3 to 5 plus one, padded to three
        ' digits and appended to the first two characters.
        SiguienteVersion = Val(Mid(MiVersion, 3, 3)) + 1

        MiVersionSiguiente = Mid(MiVersion, 1, 2) & Format(SiguienteVersion, "000")


        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionSiguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        ' Under Iniciando7, a column that already exists makes its ADD fail silently and the
        ' following ADD statements still run.
        If Iniciando7 Then On Error Resume Next


        Dim Sql_Texto As String

        '' ***** CÓDIGO DE ACTUALIZACIÓN AQUÍ *****

        Sql_Texto = "ALTER TABLE CDCTC ADD FELCDCTC DATE" : Sql(Arregla_Sql(Sql_Texto))

        ' VA2CEN is created here as DECIMAL. Version_150_151 later drops all three VA columns and
        ' re-adds VA2CEN as CHAR(3), so values written in between are not kept.
        Sql_Texto = "ALTER TABLE CEN ADD VA0CEN CHAR(3)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CEN ADD VA1CEN CHAR(1)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CEN ADD VA2CEN DECIMAL" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DEN ADD ASIDEN DECIMAL" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE CESCO ADD TOTCESCO DECIMAL" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DESCO ADD OBSDESCO CHAR(65)" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DESCO ADD IMPDESCO DECIMAL" : Sql(Arregla_Sql(Sql_Texto))
        Sql_Texto = "ALTER TABLE DESCO ADD TOTDESCO DECIMAL" : Sql(Arregla_Sql(Sql_Texto))

        ' Set before the VERSION write, as in the other steps, so a call to Version_149_150 right
        ' after this one computes its next number from this result.
        MiVersion = MiVersionSiguiente

        Sql("UPDATE VERSION SET VER = '" & MiVersionSiguiente & "'")
        Abriendo.Text = "Nueva versión " & MiVersionSiguiente & " actualizada"
        Application.DoEvents()

    End Sub


End Class
