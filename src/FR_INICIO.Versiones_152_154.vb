' Two schema-upgrade steps for the startup form, each moving the database from one version number
' to the next. Both follow the same sequence: derive the next version from MiVersion, stamp the
' VERSION table with an 'X'-prefixed marker, report progress through Depura and the Abriendo
' label, run DDL statements through Arregla_Sql and Sql, then set MiVersion and write the new
' version. Version_152_153 adds columns to DDCTC, DORTC, MODE and DORTE, creates DORTM, and
' replaces six CORTC columns. Version_153_154 drops the twenty DDCTC columns the earlier step
' adds, creates CET and extends DESCO, so the order in which the two run determines the final
' DDCTC layout.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The next version keeps the first two characters of MiVersion and increments the three digits
    ''' after them. For example, "AB153" gives Val("153") + 1 = 154 and formats to "AB154". If those
    ''' characters are not numeric, Val yields 0 and the result ends in "001".
    ''' </summary>
    Public Sub Version_153_154()
        Dim vnewVersion As String = ""
        Dim vn As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        vnewVersion = Mid(MiVersion, 1, 2) & Format(vn, "000")
        Dim sSQL As String

        ' The 'X'-prefixed current version is written before any DDL runs, so an interrupted
        ' upgrade leaves VERSION holding neither the old nor the new number. Only the final UPDATE
        ' near the end of this method replaces the marker.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & vnewVersion & " " & Datos_Catalogo_Usuario(), False)
        ' DoEvents right after this lets the label and wait cursor repaint before the long run of
        ' blocking statements begins.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & vnewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are suppressed only while Iniciando7 is true, so a failing statement is skipped
        ' and the upgrade still reaches the version stamp. Otherwise an exception leaves this
        ' method early, with the 'X' marker still in VERSION and MiVersion unchanged.
        If Iniciando7 Then On Error Resume Next

        ' The twenty F01–F20 columns added to DDCTC by Version_152_153 are removed here. Each
        ' column is dropped in its own statement, so when errors are suppressed, a column that is
        ' already missing skips only that one statement.
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F01DDCTC"
        Sql(Arregla_Sql(sSQL), "",
      False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F02DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F03DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F04DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F05DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F06DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F07DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F08DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F09DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F10DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F11DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F12DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F13DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F14DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F15DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F16DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F17DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F18DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F19DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC DROP COLUMN F20DDCTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)

        ' CET is built entirely from fixed-width CHAR columns. CODCET is the key column, made
        ' unique by the index created next.
        sSQL = "CREATE TABLE CET ( CODCET CHAR(10), " &
          " NOMCET CHAR(50), " &
          " TELCET CHAR(15), " &
          " TE1CET CHAR(15), " &
          " DIRCET CHAR(50), " &
          " CPOCET CHAR(5), " &
          " POBCET CHAR(30), " &
          " PROCET CHAR(30)) " &
          " "
        Sql(Arregla_Sql(sSQL), "",
        False, True)
        ' The index can only be created after the table statement above. This statement is passed
        ' to Sql directly, without going through Arregla_Sql, and it rejects duplicate CODCET
        ' values.
        Sql("CREATE UNIQUE INDEX [I_CET] ON [CET]([CODCET])", "",
         False, True)

        ' The DECIMAL column is declared without precision or scale, so the database's default for
        ' DECIMAL applies.
        sSQL = "ALTER TABLE DESCO ADD CARDESCO DECIMAL"
        Sql(Arregla_Sql(sSQL), "",
         False, True)

        ' MiVersion is updated before the final stamp, so a following upgrade step in the same
        ' session derives its number from this new value.
        MiVersion = vnewVersion

        ' Writing the plain new version replaces the 'X' marker and records the upgrade as
        ' finished.
        Sql("UPDATE VERSION SET VER = '" & vnewVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & vnewVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' This method uses the same version derivation as Version_153_154. For example, "AB152"
    ''' becomes "AB153".
    ''' </summary>
    Public Sub Version_152_153()
        Dim vnewVersion As String = ""
        Dim vn As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        vnewVersion = Mid(MiVersion, 1, 2) & Format(vn, "000")
        Dim sSQL As String

        ' This marks the upgrade as in progress, the same way Version_153_154 does, until the
        ' final UPDATE in this method.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & vnewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & vnewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' As in Version_153_154, failing statements are skipped only when Iniciando7 is true;
        ' otherwise the first exception ends the method with the marker left in place.
        If Iniciando7 Then On Error Resume Next

        ' A single CHAR(15) column is added to MODE.
        sSQL = "ALTER TABLE MODE ADD ESCMODE CHAR(15)"
        Sql(Arregla_Sql(sSQL), "",
              False, True)

        ' Twenty INT columns, F01 through F20, are added to DDCTC one statement at a time.
        ' Version_153_154 drops these same DDCTC columns again.
        sSQL = "ALTER TABLE DDCTC ADD F01DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
      False, True)
        sSQL = "ALTER TABLE DDCTC ADD F02DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F03DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F04DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F05DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F06DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F07DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F08DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F09DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F10DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F11DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F12DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F13DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F14DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F15DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F16DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F17DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F18DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F19DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DDCTC ADD F20DDCTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)


        ' The same twenty-column INT pattern is applied to DORTC. Version_153_154 leaves these
        ' columns in place.
        sSQL = "ALTER TABLE DORTC ADD F01DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
      False, True)
        sSQL = "ALTER TABLE DORTC ADD F02DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F03DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F04DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F05DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F06DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F07DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F08DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F09DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F10DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F11DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F12DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F13DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F14DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F15DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F16DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F17DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F18DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F19DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE DORTC ADD F20DORTC INT"
        Sql(Arregla_Sql(sSQL), "",
       False, True)

        ' DORTM rows are keyed by series, number and line, and each row carries an article code
        ' and a decimal quantity.
        sSQL = "CREATE TABLE DORTM ( SERDORTM CHAR(3), " &
          " NUMDORTM INT, " &
          " LINDORTM INT, " &
          " ARTDORTM CHAR(15), " &
          " CANDORTM DECIMAL) " &
          " "
        Sql(Arregla_Sql(sSQL), "",
        False, True)
        ' The composite unique index allows each (SERDORTM, NUMDORTM, LINDORTM) triple at most
        ' once. It must run after the CREATE TABLE above.
        Sql("CREATE UNIQUE INDEX [I_DORTM] ON [DORTM]([SERDORTM],[NUMDORTM],[LINDORTM])", "",
         False, True)

        ' Six CORTC columns are dropped before their replacements are added. No statement copies
        ' their contents into the new columns, so any data they held is lost.
        sSQL = "ALTER TABLE CORTC DROP COLUMN CORCORTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC DROP COLUMN FCRCORTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC DROP COLUMN CONCORTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC DROP COLUMN FCNCORTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC DROP COLUMN PLACORTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC DROP COLUMN FPLCORTC"
        Sql(Arregla_Sql(sSQL), "",
       False, True)

        ' Eighteen columns are added as nine CHAR(8)/DATE pairs, three each for the CR/FR, CN/FN
        ' and PL/FL groups, numbered 1 to 3.
        sSQL = "ALTER TABLE CORTC ADD CR1CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FR1CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
      False, True)
        sSQL = "ALTER TABLE CORTC ADD CR2CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FR2CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD CR3CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FR3CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD CN1CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FN1CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD CN2CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FN2CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD CN3CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FN3CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD PL1CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FL1CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD PL2CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FL2CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD PL3CORTC CHAR(8)"
        Sql(Arregla_Sql(sSQL), "",
       False, True)
        sSQL = "ALTER TABLE CORTC ADD FL3CORTC DATE"
        Sql(Arregla_Sql(sSQL), "",
       False, True)


        ' A DATE column is added to DORTE as the last schema change of this step.
        sSQL = "ALTER TABLE DORTE ADD FECDORTE DATE"
        Sql(Arregla_Sql(sSQL), "",
          False, True)


        ' Setting MiVersion here lets Version_153_154, if run next, compute its number from this
        ' step's result.
        MiVersion = vnewVersion

        ' This clears the in-progress marker by storing the new version.
        Sql("UPDATE VERSION SET VER = '" & vnewVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & vnewVersion & " actualizada"
        Application.DoEvents()
    End Sub
End Class
