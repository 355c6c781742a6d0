' Three upgrade steps on the form's partial class, each moving the stored database version forward
' by one. Each step derives its target version from MiVersion and marks the VERSION table with an
' 'X'-prefixed copy of the current version while it works. It shows progress on the Abriendo
' label, applies its changes through Sql, Sel and Graba, then writes the new version and assigns
' it to MiVersion. Because the target is computed from MiVersion rather than fixed, the steps are
' meant to be called in ascending order, each relying on the previous one having advanced
' MiVersion.
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports CrystalDecisions.Windows.Forms
Imports Newtonsoft.Json.Linq

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_390_391()

        Dim I As Integer, NVer As String

        Dim T As String, Hacer As Boolean

        ' The last three characters of MiVersion are taken as the number to increment. For example
        ' "05390" gives Mid "390", I = 391 and NVer = "05" & "391" = "05391"; a non-numeric tail
        ' makes Val return 0, so NVer would end in "001".
        I = Val(Mid(MiVersion, 3, 3)) + 1

        NVer = Mid(MiVersion, 1, 2) & Format(I, "000")

        ' The 'X' marker stays in VERSION until the final update, so a step that stops partway
        ' leaves the marked value rather than either version number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Only while Iniciando7 is true are errors from the statements below skipped; otherwise an
        ' error leaves the method before the version is rewritten.
        If Iniciando7 Then On Error Resume Next

        ' Trigger rebuilding happens only on SQL Server, but the version is still advanced on any
        ' other engine.
        If SqlServer Then

            ' Removing the TR_CLI_PCL_* triggers leaves the TR_CLI_* triggers created below as the
            ' ones that keep PCL in step with CLI.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CLI_PCL_DEL' AND TYPE = 'TR') DROP TRIGGER TR_CLI_PCL_DEL ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CLI_PCL_UPD' AND TYPE = 'TR') DROP TRIGGER TR_CLI_PCL_UPD ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CLI_PCL_INS' AND TYPE = 'TR') DROP TRIGGER TR_CLI_PCL_INS ")

            ' Each trigger is dropped by name when it exists before being created, so the step can
            ' run again over a database that already has it.
            T = "TR_CLI_DEL"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & T & "' AND TYPE = 'TR') DROP TRIGGER " & T & " ")
            Sql("CREATE TRIGGER " & T & " ON CLI    FOR DELETE AS    SET NOCOUNT ON    DELETE P FROM PCL P INNER JOIN DELETED ON P.CLIPCL = DELETED.CODCLI    ")

            T = "TR_CLI_INS"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & T & "' AND TYPE = 'TR') DROP TRIGGER " & T & " ")
            ' For each inserted client, NOMCLI, RZSCLI and TELCLI are joined with spaces, nulls
            ' counting as empty, and split by FN_PALABRAS; each distinct CADENA is stored in PCL
            ' with the client code. A DIE row with CODDIE 1 copying the client's address fields is
            ' then added unless one already exists.
            Sql("CREATE TRIGGER " & T & " ON CLI    FOR INSERT AS       DECLARE @CODIGO INT, @TEXTO VARCHAR(500), @PALABRA VARCHAR(500), @I SMALLINT, @PUESTAS VARCHAR(500)     DECLARE IR CURSOR FOR SELECT INSERTED.CODCLI, ISNULL(INSERTED.NOMCLI,'')+' '+ISNULL(INSERTED.RZSCLI,'')+' '+ISNULL(INSERTED.TELCLI,'') FROM INSERTED     OPEN IR       FETCH NEXT FROM IR INTO @CODIGO, @TEXTO       WHILE  @@FETCH_STATUS=0         BEGIN   " & vbTab & "    INSERT INTO PCL SELECT DISTINCT CADENA, @CODIGO FROM FN_PALABRAS(@TEXTO)          FETCH NEXT FROM IR INTO @CODIGO, @TEXTO        END    CLOSE IR    DEALLOCATE IR    INSERT INTO DIE (CLIDIE,CODDIE,POEDIE,PREDIE,DIEDIE,CPEDIE,TELDIE,TE1DIE,TEXDIE,DESDIE,PAIDIE,PERDIE,CGODIE,EMADIE,AGEDIE,AG2DIE,AG3DIE,AG4DIE,AG5DIE,AG6DIE,FPADIE,CPEXDIE,BCENDIE,ESTDIE)         SELECT DISTINCT CODCLI,1,POBCLI,PROCLI,DIRCLI,CPOCLI,TELCLI,TE1CLI,TEXCLI,NOMCLI,PAICLI,PERCLI,CGOCLI,EMACLI,AGECLI,AG2CLI,AG3CLI,AG4CLI,AG5CLI,AG6CLI,FPACLI,CPECLI,BCENCLI,'' FROM INSERTED        WHERE NOT EXISTS (SELECT DIE.CLIDIE FROM DIE WHERE INSERTED.CODCLI = DIE.CLIDIE AND 1 = DIE.CODDIE)  ")

            T = "TR_CLI_UPD"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & T & "' AND TYPE = 'TR') DROP TRIGGER " & T & " ")
            ' The word block runs only when CODCLI, NOMCLI, RZSCLI or TELCLI is in the UPDATE, and
            ' rebuilds words just for rows where name, business name or phone actually differ. A
            ' changed CODCLI leaves the code join unmatched, so the nulls become '' and the rows
            ' count as changed. Changing only POBCLI skips PCL, but the DIE insert and update at
            ' the end run on every update.
            Sql("CREATE TRIGGER " & T & " ON CLI    FOR UPDATE AS    SET NOCOUNT ON IF UPDATE(CODCLI) OR UPDATE(NOMCLI) OR UPDATE(RZSCLI) OR UPDATE(TELCLI) BEGIN     DECLARE @CODIGO INT, @TEXTO VARCHAR(500), @PALABRA VARCHAR(500), @I SMALLINT, @PUESTAS VARCHAR(500)     DELETE P FROM PCL P INNER JOIN DELETED ON P.CLIPCL = DELETED.CODCLI LEFT OUTER JOIN INSERTED ON DELETED.CODCLI = INSERTED.CODCLI WHERE ISNULL(INSERTED.NOMCLI,'') != ISNULL(DELETED.NOMCLI,'') OR ISNULL(INSERTED.RZSCLI,'') != ISNULL(DELETED.RZSCLI,'') OR ISNULL(INSERTED.TELCLI,'') != ISNULL(DELETED.TELCLI,'')     DECLARE IR CURSOR FOR SELECT INSERTED.CODCLI, ISNULL(INSERTED.NOMCLI,'')+' '+ISNULL(INSERTED.RZSCLI,'')+' '+ISNULL(INSERTED.TELCLI,'') FROM INSERTED LEFT OUTER JOIN DELETED ON INSERTED.CODCLI = DELETED.CODCLI WHERE ISNULL(INSERTED.NOMCLI,'') != ISNULL(DELETED.NOMCLI,'') OR ISNULL(INSERTED.RZSCLI,'') != ISNULL(DELETED.RZSCLI,'') OR ISNULL(INSERTED.TELCLI,'') != ISNULL(DELETED.TELCLI,'')     OPEN IR       FETCH NEXT FROM IR INTO @CODIGO, @TEXTO       WHILE  @@FETCH_STATUS=0         BEGIN   " & vbTab & "    INSERT INTO PCL SELECT DISTINCT CADENA, @CODIGO FROM FN_PALABRAS(@TEXTO)          FETCH NEXT FROM IR INTO @CODIGO, @TEXTO        END    CLOSE IR    DEALLOCATE IR END INSERT INTO DIE (CLIDIE,CODDIE,POEDIE,PREDIE,DIEDIE,CPEDIE,TELDIE,TE1DIE,TEXDIE,DESDIE,PAIDIE,PERDIE,CGODIE,EMADIE,AGEDIE,AG2DIE,AG3DIE,AG4DIE,AG5DIE,AG6DIE,FPADIE,CPEXDIE,BCENDIE,ESTDIE)     SELECT DISTINCT CODCLI,1,POBCLI,PROCLI,DIRCLI,CPOCLI,TELCLI,TE1CLI,TEXCLI,NOMCLI,PAICLI,PERCLI,CGOCLI,EMACLI,AGECLI,AG2CLI,AG3CLI,AG4CLI,AG5CLI,AG6CLI,FPACLI,CPECLI,BCENCLI,'' FROM INSERTED    WHERE NOT EXISTS (SELECT DIE.CLIDIE FROM DIE WHERE INSERTED.CODCLI = DIE.CLIDIE AND 1 = DIE.CODDIE) UPDATE DIE SET POEDIE=POBCLI,PREDIE=PROCLI,DIEDIE=DIRCLI,CPEDIE=CPOCLI,TELDIE=TELCLI,TE1DIE=TE1CLI,TEXDIE=TEXCLI,DESDIE=NOMCLI,PAIDIE=PAICLI,PERDIE=PERCLI,CGODIE=CGOCLI,EMADIE=EMACLI,AGEDIE=AGECLI,AG2DIE=AG2CLI,AG3DIE=AG3CLI,AG4DIE=AG4CLI,AG5DIE=AG5CLI,AG6DIE=AG6CLI,FPADIE=FPACLI,CPEXDIE=CPECLI,BCENDIE=BCENCLI    FROM DIE INNER JOIN INSERTED ON INSERTED.CODCLI = DIE.CLIDIE AND 1 = DIE.CODDIE  ")

            ' The PRO side mirrors the CLI side, with PPL holding the words and DIP the first
            ' address row.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_PRO_PPL_DEL' AND TYPE = 'TR') DROP TRIGGER TR_PRO_PPL_DEL ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_PRO_PPL_UPD' AND TYPE = 'TR') DROP TRIGGER TR_PRO_PPL_UPD ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_PRO_PPL_INS' AND TYPE = 'TR') DROP TRIGGER TR_PRO_PPL_INS ")

            ' Each PRO trigger is skipped when Haz_Susti_Tablas is set and
            ' Se_Sustituye_Tabla("PRO") returns true; the same test is repeated before each of the
            ' three triggers.
            Hacer = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRO") Then
                    Hacer = False
                End If
            End If
            If Hacer Then
                T = "TR_PRO_DEL"
                Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & T & "' AND TYPE = 'TR') DROP TRIGGER " & T & " ")
                Sql("CREATE TRIGGER " & T & " ON PRO    FOR DELETE AS  SET NOCOUNT ON    DELETE P FROM PPL P INNER JOIN DELETED ON P.PROPPL = DELETED.CODPRO   ")
            End If

            Hacer = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRO") Then
                    Hacer = False
                End If
            End If
            If Hacer Then
                T = "TR_PRO_INS"
                Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & T & "' AND TYPE = 'TR') DROP TRIGGER " & T & " ")
                ' Same pattern as TR_CLI_INS, but the DIP copy has its own column set, including
                ' CENTDIP taken from CENTPRO.
                Sql("CREATE TRIGGER " & T & " ON PRO    FOR INSERT AS     DECLARE @CODIGO INT, @TEXTO VARCHAR(500), @PALABRA VARCHAR(500), @I SMALLINT, @PUESTAS VARCHAR(500)     DECLARE IR CURSOR FOR SELECT INSERTED.CODPRO, ISNULL(INSERTED.NOMPRO,'')+' '+ISNULL(INSERTED.RZSPRO,'')+' '+ISNULL(INSERTED.TELPRO,'') FROM INSERTED      OPEN IR       FETCH NEXT FROM IR INTO @CODIGO, @TEXTO       WHILE  @@FETCH_STATUS=0         BEGIN      " & vbTab & " INSERT INTO PPL SELECT DISTINCT CADENA, @CODIGO FROM FN_PALABRAS(@TEXTO)          FETCH NEXT FROM IR INTO @CODIGO, @TEXTO        END    CLOSE IR    DEALLOCATE IR    INSERT INTO DIP (PRODIP,CODDIP,POEDIP,PREDIP,DIEDIP,CPEDIP,TELDIP,TE1DIP,TEXDIP,DESDIP,PAIDIP,PERDIP,CGODIP,EMADIP,CPEXDIP,CENTDIP)         SELECT DISTINCT CODPRO,1,POBPRO,PROPRO,DIRPRO,CPOPRO,TELPRO,TE1PRO,TEXPRO,NOMPRO,PAIPRO,PERPRO,CGOPRO,EMAPRO,CPEPRO,CENTPRO FROM INSERTED        WHERE NOT EXISTS (SELECT DIP.PRODIP FROM DIP WHERE INSERTED.CODPRO = DIP.PRODIP AND 1 = DIP.CODDIP)  ")
            End If

            Hacer = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRO") Then
                    Hacer = False
                End If
            End If
            If Hacer Then
                T = "TR_PRO_UPD"
                Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & T & "' AND TYPE = 'TR') DROP TRIGGER " & T & " ")
                ' As with TR_CLI_UPD, PPL is rebuilt only for rows whose NOMPRO, RZSPRO or TELPRO
                ' differ, while the DIP row with CODDIP 1 is inserted or refreshed on every
                ' update.
                Sql("CREATE TRIGGER " & T & " ON PRO    FOR UPDATE AS  IF UPDATE(CODPRO) OR UPDATE(NOMPRO) OR UPDATE(RZSPRO) OR UPDATE(TELPRO) BEGIN     DECLARE @CODIGO INT, @TEXTO VARCHAR(500), @PALABRA VARCHAR(500), @I SMALLINT, @PUESTAS VARCHAR(500)     DELETE P FROM PPL P INNER JOIN DELETED ON P.PROPPL = DELETED.CODPRO LEFT OUTER JOIN INSERTED ON DELETED.CODPRO = INSERTED.CODPRO WHERE ISNULL(INSERTED.NOMPRO,'') != ISNULL(DELETED.NOMPRO,'') OR ISNULL(INSERTED.RZSPRO,'') != ISNULL(DELETED.RZSPRO,'') OR ISNULL(INSERTED.TELPRO,'') != ISNULL(DELETED.TELPRO,'')     DECLARE IR CURSOR FOR SELECT INSERTED.CODPRO, ISNULL(INSERTED.NOMPRO,'')+' '+ISNULL(INSERTED.RZSPRO,'')+' '+ISNULL(INSERTED.TELPRO,'') FROM INSERTED LEFT OUTER JOIN DELETED ON INSERTED.CODPRO = DELETED.CODPRO WHERE ISNULL(INSERTED.NOMPRO,'') != ISNULL(DELETED.NOMPRO,'') OR ISNULL(INSERTED.RZSPRO,'') != ISNULL(DELETED.RZSPRO,'') OR ISNULL(INSERTED.TELPRO,'') != ISNULL(DELETED.TELPRO,'')     OPEN IR       FETCH NEXT FROM IR INTO @CODIGO, @TEXTO       WHILE  @@FETCH_STATUS=0         BEGIN      " & vbTab & " INSERT INTO PPL SELECT DISTINCT CADENA, @CODIGO FROM FN_PALABRAS(@TEXTO)          FETCH NEXT FROM IR INTO @CODIGO, @TEXTO        END    CLOSE IR    DEALLOCATE IR END INSERT INTO DIP (PRODIP,CODDIP,POEDIP,PREDIP,DIEDIP,CPEDIP,TELDIP,TE1DIP,TEXDIP,DESDIP,PAIDIP,PERDIP,CGODIP,EMADIP,CPEXDIP,CENTDIP)     SELECT DISTINCT CODPRO,1,POBPRO,PROPRO,DIRPRO,CPOPRO,TELPRO,TE1PRO,TEXPRO,NOMPRO,PAIPRO,PERPRO,CGOPRO,EMAPRO,CPEPRO,CENTPRO FROM INSERTED    WHERE NOT EXISTS (SELECT DIP.PRODIP FROM DIP WHERE INSERTED.CODPRO = DIP.PRODIP AND 1 = DIP.CODDIP) UPDATE DIP SET POEDIP=POBPRO,PREDIP=PROPRO,DIEDIP=DIRPRO,CPEDIP=CPOPRO,TELDIP=TELPRO,TE1DIP=TE1PRO,TEXDIP=TEXPRO,DESDIP=NOMPRO,PAIDIP=PAIPRO,PERDIP=PERPRO,CGODIP=CGOPRO,EMADIP=EMAPRO,CPEXDIP=CPEPRO,CENTDIP=CENTPRO    FROM DIP INNER JOIN INSERTED ON INSERTED.CODPRO = DIP.PRODIP AND 1 = DIP.CODDIP  ")
            End If

        End If

        ' The new version replaces the 'X' marker only after all statements have run, and
        ' MiVersion is updated so the next step computes its target from it.
        MiVersion = NVer : Sql("UPDATE VERSION SET VER = '" & NVer & "'")

        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_389_390()

        Dim I As Integer, NVer As String

        Dim S As String

        I = Val(Mid(MiVersion, 3, 3)) + 1

        NVer = Mid(MiVersion, 1, 2) & Format(I, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        If SqlServer Then

            ' On SQL Server the new columns are NOT NULL with an empty default, so existing DHO
            ' rows receive ''.
            S = "ALTER TABLE DHO ADD ARTDHO VARCHAR(15) NOT NULL DEFAULT ''" : Sql(Arregla_Sql(S))
            S = "ALTER TABLE DHO ADD MATDHO VARCHAR(15) NOT NULL DEFAULT ''" : Sql(Arregla_Sql(S))

        Else

            ' On other engines the columns are added as CHAR(15) with no default, so existing rows
            ' hold null.
            S = "ALTER TABLE DHO ADD ARTDHO CHAR(15)" : Sql(Arregla_Sql(S))
            S = "ALTER TABLE DHO ADD MATDHO CHAR(15)" : Sql(Arregla_Sql(S))

        End If

        MiVersion = NVer : Sql("UPDATE VERSION SET VER = '" & NVer & "'")

        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_388_389()

        Dim I As Integer, NVer As String

        Dim S As String, DsRes As DataSet, DrDat As DataRow

        I = Val(Mid(MiVersion, 3, 3)) + 1

        NVer = Mid(MiVersion, 1, 2) & Format(I, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Only rows with key INICIO-PANT-COSTES are read and possibly rewritten.
        S = "SELECT * FROM CFGPRE WHERE CLACFGPRE = 'INICIO-PANT-COSTES'"
        DsRes = Sel(S) : For Each DrDat In DsRes.Tables(0).Rows
            ' QuitarNulos runs before VALCFGPRE is read. The InStr test makes the step repeatable,
            ' because rows that already list U-PRO-DAP are left untouched.
            QuitarNulos(DrDat, True) : If InStr(DrDat.Item("VALCFGPRE"), "U-PRO-DAP") = 0 Then
                ' U-PRO-DAP is inserted right after U-MOD-PRE, so "U-MOD-PRE,U-X" becomes
                ' "U-MOD-PRE,U-PRO-DAP,U-X". A value without U-MOD-PRE is left unchanged but is
                ' still passed to Graba.
                DrDat.Item("VALCFGPRE") = Replace(DrDat.Item("VALCFGPRE"), "U-MOD-PRE", "U-MOD-PRE,U-PRO-DAP")
                Graba("CFGPRE", DrDat, "S")
            End If
        Next

        MiVersion = NVer : Sql("UPDATE VERSION SET VER = '" & NVer & "'")

        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()

    End Sub

End Class
