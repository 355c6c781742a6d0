Partial Module Version8

    ''' <summary>
    ''' Refreshes the integrity rules on SQL Server. Each CHECK rule is dropped by name if it exists
    ''' and then added again. Running it twice gives the same result, and an edited definition
    ''' replaces the old one on the next run. Foreign keys are only added when missing. A few are
    ''' dropped, depending on settings and company. Every rule is added WITH NOCHECK, so rows
    ''' already stored are not validated; only rows inserted or updated later must satisfy it.
    ''' </summary>
    Public Sub Crea_Restricciones()
        ' Holds one table's verdict at a time. Before each table's block it is reset to True, and
        ' it is cleared only when Haz_Susti_Tablas is on and Se_Sustituye_Tabla reports that
        ' table. The block that follows reads it once. A block that forgets the reset would
        ' inherit the previous table's verdict.
        Dim HaztTabla As Boolean

        ' The whole method runs only on SQL Server; with any other engine it returns without
        ' touching the database. The statements rely on OBJECT_ID, SYSINDEXES and ALTER TABLE ...
        ' WITH NOCHECK, which belong to SQL Server.
        If SqlServer Then
            ' Sql_Is has three roles: the conditional drop of a CHECK rule, the whole statement of
            ' each foreign key add or drop, and, inside the loops, the three- or five-letter table
            ' prefix that the rule and column names are built from.
            Dim Sql_Is As String = ""

            ' Sql_Si is cleared to "" many times but carries meaning in one place only: the
            ' tolerance text ("0.5" or "0.05") spliced into the line-total rules.
            Dim Sql_Si As String = ""
            ' Sql_Si_R is passed as the second argument of Datos.Sql, the connection argument. It
            ' stays "", so every statement goes to the company's database, as the Version7 helpers
            ' do with an empty ConnStr.
            Dim Sql_Si_R As String = ""
            ' Sql holds each CHECK add. In the foreign key part it is set to "" and passed as the
            ' connection argument instead, so it must be emptied before it is reused there.
            Dim Sql As String
            ' Sql_Es and Sql_No play the roles of Sql_Is and the empty connection argument inside
            ' the loops, so the prefix in Sql_Is survives while the statements are built from it.
            Dim Sql_Es As String
            Dim Sql_No As String
            ' Loop counter for the per-table loops; its largest value is 9, well within a Short.
            Dim I As Short
            ' Mensajeerror and Hayerror are set to False and True before every call to Datos.Sql
            ' below, so each statement runs with the same pair of options whatever an earlier call
            ' left behind.
            Dim Mensajeerror As Boolean = False
            Dim Hayerror As Boolean = True

            ' The drop only runs if an object of type 'C' (check constraint) with this name
            ' exists. The add right after would fail if the name were still taken, so the drop
            ' must come first.
            Sql_Is = "IF OBJECT_ID('WCPE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE WCPE DROP CONSTRAINT WCPE_RESTRICCIONES"
            ' The drop is issued even on a fresh database: OBJECT_ID returns NULL there, the IF
            ' skips the ALTER, and the batch does nothing.
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' NULL makes a CHECK expression unknown, and SQL Server accepts the row. A NULL
            ' NUMWCPE is not rejected here. The same holds for every comparison below that is not
            ' wrapped in ISNULL.
            Sql = "ALTER TABLE WCPE WITH NOCHECK ADD CONSTRAINT WCPE_RESTRICCIONES CHECK (NUMWCPE > 0)"
            ' Sql_Si_R is set back to "" before the add. It is the connection argument, so
            ' anything else left in it would send the add elsewhere.
            Sql_Si = ""
            Sql_Si_R = ""
            Mensajeerror = False
            Hayerror = True
            ' The add runs whether or not the drop found anything. WITH NOCHECK means existing
            ' WCPE rows with NUMWCPE 0 or below do not stop it; only later inserts and updates are
            ' tested.
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' WDPE lines are also tied to their WCPE header by FK_WDPE_WCPE further down. This
            ' CHECK covers only the sign of the numbers, not the match with a header.
            Sql_Is = "IF OBJECT_ID('WDPE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE WDPE DROP CONSTRAINT WDPE_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Both the document number and the line number must be positive.
            Sql = "ALTER TABLE WDPE WITH NOCHECK ADD CONSTRAINT WDPE_RESTRICCIONES CHECK (NUMWDPE > 0 AND LINWDPE > 0)"
            Sql_Si = ""
            Sql_Si_R = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('AFC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE AFC DROP CONSTRAINT AFC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Example: NUMAFC 0 or -3 is rejected on insert or update, 1 is accepted, and NULL
            ' passes because the comparison is unknown.
            Sql = "ALTER TABLE AFC WITH NOCHECK ADD CONSTRAINT AFC_RESTRICCIONES CHECK (NUMAFC > 0)"
            Sql_Si = ""
            Sql_Si_R = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('AFP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE AFP DROP CONSTRAINT AFP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Same shape as AFC, on the number column of AFP.
            Sql = "ALTER TABLE AFP WITH NOCHECK ADD CONSTRAINT AFP_RESTRICCIONES CHECK (NUMAFP > 0)"
            Sql_Si = ""
            Sql_Si_R = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('AGC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE AGC DROP CONSTRAINT AGC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Both columns must be positive together. A row with AGEAGC 5 and NUMAGC 0 fails, and
            ' so does one with AGEAGC 0.
            Sql = "ALTER TABLE AGC WITH NOCHECK ADD CONSTRAINT AGC_RESTRICCIONES CHECK (AGEAGC > 0 AND NUMAGC > 0)"
            Sql_Si = ""
            Sql_Si_R = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The rules for a table are refreshed only when it is not replaced. With
            ' Haz_Susti_Tablas off, they are always refreshed.
            HaztTabla = True
            ' Haz_Susti_Tablas gates the replacement test, so Se_Sustituye_Tabla is consulted for
            ' AGE only when the setting is on.
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("AGE") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('AGE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE AGE DROP CONSTRAINT AGE_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' AGE codes are the target of several foreign keys below (FK_CLI_AGE, FK_CRC_AGE,
                ' FK_PRO_AGE and others). The positive-code rule keeps new agents from taking 0 or
                ' a negative code.
                Sql = "ALTER TABLE AGE WITH NOCHECK ADD CONSTRAINT AGE_RESTRICCIONES CHECK (CODAGE > 0)"
                Sql_Si = ""
                Sql_Si_R = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            Sql_Is = "IF OBJECT_ID('AGV_RESTRICCIONES','C') IS NOT NULL ALTER TABLE AGV DROP CONSTRAINT AGV_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Both the code and the agent of an AGV row must be positive. The client column of AGV
            ' is covered separately by FK_AGV_CLI.
            Sql = "ALTER TABLE AGV WITH NOCHECK ADD CONSTRAINT AGV_RESTRICCIONES CHECK (CODAGV > 0 AND AGEAGV > 0)"
            Sql_Si = ""
            Sql_Si_R = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Same replacement pattern as for AGE, now for the warehouse table.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ALM") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' The drop uses the same rule name in both branches below, so switching
                ' ALMACENALFA on or off swaps one definition for the other on the next run.
                Sql_Is = "IF OBJECT_ID('ALM_RESTRICCIONES','C') IS NOT NULL ALTER TABLE ALM DROP CONSTRAINT ALM_RESTRICCIONES"
                Sql_Si = ""
                Sql_Si_R = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' InStr matches the text anywhere in Accesos_Varios. Any value containing
                ' "ALMACENALFA=1" switches warehouse codes to text, and the rule then compares
                ' against '' instead of 0.
                If InStr(Accesos_Varios, "ALMACENALFA=1") > 0 Then
                    Sql = "ALTER TABLE ALM WITH NOCHECK ADD CONSTRAINT ALM_RESTRICCIONES CHECK (CODALM <> '')"
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
                Else
                    ' Numeric warehouse codes: 0 and negatives are rejected, and NULL passes.
                    Sql = "ALTER TABLE ALM WITH NOCHECK ADD CONSTRAINT ALM_RESTRICCIONES CHECK (CODALM > 0)"
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
                End If
            End If

            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ARA") Then
                    HaztTabla = False
                End If
            End If
            ' The item-warehouse-lot table is skipped when it is replaced, and the FK_ARA_ALM key
            ' and the lot keys further down follow the same test.
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('ARA_RESTRICCIONES','C') IS NOT NULL ALTER TABLE ARA DROP CONSTRAINT ARA_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' Comparing with '' rejects empty and all-space codes, since SQL Server ignores
                ' trailing spaces in the comparison. NULL still passes.
                Sql = "ALTER TABLE ARA WITH NOCHECK ADD CONSTRAINT ARA_RESTRICCIONES CHECK (ARTARA > '')"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' ARACO has no replacement test, so its rule is refreshed on every SQL Server run.
            Sql_Is = "IF OBJECT_ID('ARACO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE ARACO DROP CONSTRAINT ARACO_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' MODARACO must hold some non-blank text; as with the other "> ''" rules, a NULL
            ' passes.
            Sql = "ALTER TABLE ARACO WITH NOCHECK ADD CONSTRAINT ARACO_RESTRICCIONES CHECK (MODARACO > '')"
            Sql_Si = ""
            Sql_Si_R = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ART") Then
                    HaztTabla = False
                End If
            End If
            ' The ART rule is refreshed only when ART is not replaced, or when Haz_Susti_Tablas is
            ' off.
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('ART_RESTRICCIONES','C') IS NOT NULL ALTER TABLE ART DROP CONSTRAINT ART_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' Item codes must be non-empty and free of carriage return (CHAR 13), tab (CHAR 9)
                ' and '*'. '*' is not a LIKE wildcard, so '%*%' matches a literal asterisk.
                Sql = "ALTER TABLE ART WITH NOCHECK ADD CONSTRAINT ART_RESTRICCIONES CHECK (CODART > '' AND NOT (CODART LIKE '%'+CHAR(13)+'%' OR CODART LIKE '%'+CHAR(9)+'%' OR CODART LIKE '%*%' ) )"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)


                ' The GLOART rule is added only while LOT is "S". Once added it stays, because
                ' only this branch drops it.
                If Par("LOT") = "S" Then
                    ' The GLOART rule is refreshed inside the ART block, so a replaced ART also
                    ' skips it whatever LOT says.
                    Sql_Is = "IF OBJECT_ID('ART_RESTRICCIONES_GLOART','C') IS NOT NULL ALTER TABLE ART DROP CONSTRAINT ART_RESTRICCIONES_GLOART"
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                    ' ISNULL turns NULL into '', which is not in the list, so a NULL GLOART is
                    ' rejected. Without it the NULL would pass.
                    Sql = "ALTER TABLE ART WITH NOCHECK ADD CONSTRAINT ART_RESTRICCIONES_GLOART CHECK (ISNULL(GLOART,'') IN ('S','N') )"
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
                End If
            End If
            ' The ART replacement test is repeated for the rule that follows; with the same
            ' setting and answer it gives the same verdict as before.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ART") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' Both the drop and the add sit inside the company test. For a company outside it,
                ' this rule is neither added nor removed, so one stored from an earlier run stays
                ' in place.
                If Empresa("METALTEX") Or Empresa("DULMONT") Then
                    Sql_Is = "IF OBJECT_ID('ART_UPC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE ART DROP CONSTRAINT ART_UPC_RESTRICCIONES"
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                    ' An item with UPC zero and a non-zero PMC is accepted only when INVART is
                    ' 'N'.
                    Sql = "ALTER TABLE ART WITH NOCHECK ADD CONSTRAINT ART_UPC_RESTRICCIONES CHECK (NOT (UPCART = 0 AND PMCART <> 0) OR INVART = 'N')"
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
                End If
            End If

            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("BCO") Then
                    HaztTabla = False
                End If
            End If
            ' Bank codes are text, so the rule asks for a non-blank code instead of a positive
            ' number.
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('BCO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE BCO DROP CONSTRAINT BCO_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE BCO WITH NOCHECK ADD CONSTRAINT BCO_RESTRICCIONES CHECK (CODBCO > '')"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If
            ' Both parts stay "" unless the company test below matches. Spliced into the CAC rule,
            ' they then add nothing and leave the plain AL/TI prefix test.
            Dim PrimerParente As String = ""
            Dim SegundoParente As String = ""
            If Empresa("PIZZA") Then
                ' For PIZZA the prefix test is wrapped in its own parentheses, so the OR only
                ' widens the document-prefix test and does not escape the AND chain. It becomes
                ' ((prefix AL or TI) OR first letter 'A') AND the other conditions. The
                ' parentheses balance whether or not this branch runs.
                PrimerParente = "("
                SegundoParente = " OR SUBSTRING(DOCCAC,1,1) = 'A')"
            End If

            ' The drop runs whatever the company test gave, so the definition built just below
            ' always replaces the stored one.
            Sql_Is = "IF OBJECT_ID('CAC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CAC DROP CONSTRAINT CAC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' NUMCAC must lie between 1 and 9999998. A blank or single-space ESTCAC is rejected.
            ' Client, address, payment method and agent codes must be positive.
            Sql = "ALTER TABLE CAC WITH NOCHECK ADD CONSTRAINT CAC_RESTRICCIONES CHECK " & PrimerParente & "(SUBSTRING(DOCCAC,1,2) IN ('AL','TI') " & SegundoParente & " AND TIPCAC > '' AND NUMCAC > 0 AND NUMCAC < 9999999 AND CLICAC > 0 AND DIECAC > 0 AND FPACAC > 0 AND AGECAC > 0 AND ESTCAC NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Cash movements are skipped when MCA is replaced.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("MCA") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('MCA_RESTRICCIONES','C') IS NOT NULL ALTER TABLE MCA DROP CONSTRAINT MCA_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)

                ' The ISNULL wrappers make NULL count as 0 or '', so missing cash, counter, entry
                ' or user values are rejected rather than passed as unknown.
                Sql = "ALTER TABLE MCA WITH NOCHECK ADD CONSTRAINT MCA_RESTRICCIONES CHECK (CODMCA > 0 AND ISNULL(CAJMCA,0) > 0 AND ISNULL(CTRMCA,0) > 0 AND ISNULL(ASIMCA,0) > 0 AND ISNULL(ASFMCA,0) > 0 AND ISNULL(USUMCA,'') > '') "
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' The till table follows the same replacement pattern.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("CAJ") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('CAJ_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CAJ DROP CONSTRAINT CAJ_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' USUCAJ is wrapped in ISNULL, so a till with no user is rejected. CODCAJ is not
                ' wrapped, so a NULL code would still pass.
                Sql = "ALTER TABLE CAJ WITH NOCHECK ADD CONSTRAINT CAJ_RESTRICCIONES CHECK (CODCAJ > 0 AND ISNULL(USUCAJ,'') > '')"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' CAP headers have no replacement test and are refreshed every run.
            Sql_Is = "IF OBJECT_ID('CAP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CAP DROP CONSTRAINT CAP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Only an 'AL' prefix is allowed here. Unlike CAC, there is no agent column in the
            ' test, and the supplier (PROCAP) must be positive. Example: DOCCAP 'ALB', NUMCAP 12,
            ' all codes 1, ESTCAP 'P' passes.
            Sql = "ALTER TABLE CAP WITH NOCHECK ADD CONSTRAINT CAP_RESTRICCIONES CHECK (SUBSTRING(DOCCAP,1,2) IN ('AL') AND TIPCAP > '' AND NUMCAP > 0 AND NUMCAP < 9999999 AND PROCAP > 0 AND DIECAP > 0 AND FPACAP > 0 AND ESTCAP NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The CAR rule is always refreshed. Its link to MAE or to COB is chosen by the PORTA
            ' setting near the end.
            Sql_Is = "IF OBJECT_ID('CAR_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CAR DROP CONSTRAINT CAR_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' CLICAR only has to be non-zero, so negative client codes are accepted here. ESTCAR
            ' is compared as a string range, so any value sorting between 'A' and 'Z' in the
            ' column's collation passes, including longer strings starting with A to Y.
            Sql = "ALTER TABLE CAR WITH NOCHECK ADD CONSTRAINT CAR_RESTRICCIONES CHECK (DOCCAR > '' AND TIPCAR > '' AND CDCCAR > 0 AND NRCCAR > 0 AND CLICAR <> 0 AND FPACAR > 0 AND AGECAR > 0 AND ESTCAR >= 'A' AND ESTCAR <= 'Z' )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('CAS_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CAS DROP CONSTRAINT CAS_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Entry headers need a non-blank type and a positive entry number. These are the
            ' columns that DAS, DAST and DASC reference through their foreign keys to CAS.
            Sql = "ALTER TABLE CAS WITH NOCHECK ADD CONSTRAINT CAS_RESTRICCIONES CHECK (TIPCAS > '' AND ASICAS > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CDCTC carries a series column as well; the detail table DDCTC references all four of
            ' number, series, document and type.
            Sql_Is = "IF OBJECT_ID('CDCTC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CDCTC DROP CONSTRAINT CDCTC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Example: SERCDCTC '' is rejected, NUMCDCTC 9999999 is rejected, and 9999998 is the
            ' largest number accepted.
            Sql = "ALTER TABLE CDCTC WITH NOCHECK ADD CONSTRAINT CDCTC_RESTRICCIONES CHECK (DOCCDCTC > '' AND TIPCDCTC > '' AND SERCDCTC > '' AND NUMCDCTC > 0 AND NUMCDCTC < 9999999 AND CLICDCTC > 0 AND DIECDCTC > 0 AND FPACDCTC > 0 AND AGECDCTC > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('CDPTC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CDPTC DROP CONSTRAINT CDPTC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' The supplier-side counterpart of CDCTC, with PROCDPTC instead of a client code.
            ' Unlike CAP and CFP, the agent code must also be positive here.
            Sql = "ALTER TABLE CDPTC WITH NOCHECK ADD CONSTRAINT CDPTC_RESTRICCIONES CHECK (DOCCDPTC > '' AND TIPCDPTC > '' AND SERCDPTC > '' AND NUMCDPTC > 0 AND NUMCDPTC < 9999999 AND PROCDPTC > 0 AND DIECDPTC > 0 AND FPACDPTC > 0 AND AGECDPTC > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CES is skipped when replaced. FK_CES_ART further down ties ARTCES to ART when ART is
            ' kept.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("CES") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('CES_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CES DROP CONSTRAINT CES_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE CES WITH NOCHECK ADD CONSTRAINT CES_RESTRICCIONES CHECK (ARTCES > '')"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' CESCO is always refreshed and needs a non-blank MODCESCO.
            Sql_Is = "IF OBJECT_ID('CESCO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CESCO DROP CONSTRAINT CESCO_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CESCO WITH NOCHECK ADD CONSTRAINT CESCO_RESTRICCIONES CHECK (MODCESCO > '')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The invoice header rule follows the same pattern as CAC with prefix 'FA'.
            Sql_Is = "IF OBJECT_ID('CFC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CFC DROP CONSTRAINT CFC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' SUBSTRING takes the first two characters, so DOCCFC 'FAC' and 'FA1' pass while 'AL'
            ' fails.
            Sql = "ALTER TABLE CFC WITH NOCHECK ADD CONSTRAINT CFC_RESTRICCIONES CHECK (SUBSTRING(DOCCFC,1,2) IN ('FA') AND TIPCFC > '' AND NUMCFC > 0 AND NUMCFC < 9999999 AND CLICFC > 0 AND DIECFC > 0 AND FPACFC > 0 AND AGECFC > 0 AND ESTCFC NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('CFP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CFP DROP CONSTRAINT CFP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' The supplier invoice header, with PROCFP in place of client and agent.
            Sql = "ALTER TABLE CFP WITH NOCHECK ADD CONSTRAINT CFP_RESTRICCIONES CHECK (SUBSTRING(DOCCFP,1,2) IN ('FA') AND TIPCFP > '' AND NUMCFP > 0 AND NUMCFP < 9999999 AND PROCFP > 0 AND DIECFP > 0 AND FPACFP > 0 AND ESTCFP NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('CHO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CHO DROP CONSTRAINT CHO_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' CHO numbers are positive; DHO and HDHO lines reference NUMCHO through the keys
            ' FK_DHO_CHO and FK_HDHO_CHO below.
            Sql = "ALTER TABLE CHO WITH NOCHECK ADD CONSTRAINT CHO_RESTRICCIONES CHECK (NUMCHO > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' This check does not look at Haz_Susti_Tablas. The table is skipped whenever
            ' Se_Sustituye_Tabla reports it replaced.
            If Not Se_Sustituye_Tabla("CLA") Then
                Sql_Is = "IF OBJECT_ID('CLA_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CLA DROP CONSTRAINT CLA_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' CODCLA only has to be non-zero, so negative codes are allowed. The same holds
                ' for CODPRO, PRODIP, PROPRM, PROCPR and NUMHUE.
                Sql = "ALTER TABLE CLA WITH NOCHECK ADD CONSTRAINT CLA_RESTRICCIONES CHECK (CODCLA <> 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' Both the family and the client of a CLF row must be positive. This table has no
            ' replacement test.
            Sql_Is = "IF OBJECT_ID('CLF_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CLF DROP CONSTRAINT CLF_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CLF WITH NOCHECK ADD CONSTRAINT CLF_RESTRICCIONES CHECK (FAMCLF > 0 AND CLICLF > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Like CLA, this test ignores Haz_Susti_Tablas: a replaced CLI loses its rule refresh
            ' whether or not the setting is on.
            If Not Se_Sustituye_Tabla("CLI") Then
                Sql_Is = "IF OBJECT_ID('CLI_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CLI DROP CONSTRAINT CLI_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE CLI WITH NOCHECK ADD CONSTRAINT CLI_RESTRICCIONES CHECK (CODCLI > 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' CLN needs both a non-blank item and a positive client.
            If Not Se_Sustituye_Tabla("CLN") Then
                Sql_Is = "IF OBJECT_ID('CLN_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CLN DROP CONSTRAINT CLN_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE CLN WITH NOCHECK ADD CONSTRAINT CLN_RESTRICCIONES CHECK (ARTCLN > '' AND CLICLN > 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' CLP rows need positive client and code.
            If Not Se_Sustituye_Tabla("CLP") Then
                Sql_Is = "IF OBJECT_ID('CLP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CLP DROP CONSTRAINT CLP_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE CLP WITH NOCHECK ADD CONSTRAINT CLP_RESTRICCIONES CHECK (CLICLP > 0 AND CODCLP > 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' CLR is keyed by text, so the rule asks for a non-blank code.
            Sql_Is = "IF OBJECT_ID('CLR_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CLR DROP CONSTRAINT CLR_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CLR WITH NOCHECK ADD CONSTRAINT CLR_RESTRICCIONES CHECK (CODCLR > '')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CMO headers need document, type and a number from 1 to 9999998. DMO lines reference
            ' them by number, type and document through FK_DMO_CMO.
            Sql_Is = "IF OBJECT_ID('CMO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CMO DROP CONSTRAINT CMO_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CMO WITH NOCHECK ADD CONSTRAINT CMO_RESTRICCIONES CHECK (DOCCMO > '' AND TIPCMO > '' AND NUMCMO > 0 AND NUMCMO < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CMX needs positive client and MONCMX values and a non-blank item.
            Sql_Is = "IF OBJECT_ID('CMX_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CMX DROP CONSTRAINT CMX_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CMX WITH NOCHECK ADD CONSTRAINT CMX_RESTRICCIONES CHECK (CLICMX > 0 AND MONCMX > 0 AND ARTCMX > '')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Every part of the COB key must be filled in or positive. Under PORTA "S" four of
            ' these columns form FK_COB_CAR.
            Sql_Is = "IF OBJECT_ID('COB_RESTRICCIONES','C') IS NOT NULL ALTER TABLE COB DROP CONSTRAINT COB_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE COB WITH NOCHECK ADD CONSTRAINT COB_RESTRICCIONES CHECK (DOCCOB > '' AND TIPCOB > '' AND CDCCOB > 0 AND NRCCOB > 0 AND ORDCOB > 0 AND CLICOB > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The order header allows 'PE' and 'TI' prefixes; the series table SERCPC below allows
            ' 'PE' or exactly 'TIP'.
            Sql_Is = "IF OBJECT_ID('CPC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CPC DROP CONSTRAINT CPC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CPC WITH NOCHECK ADD CONSTRAINT CPC_RESTRICCIONES CHECK (SUBSTRING(DOCCPC,1,2) IN ('PE','TI') AND TIPCPC > '' AND NUMCPC > 0 AND NUMCPC < 9999999 AND CLICPC > 0 AND DIECPC > 0 AND FPACPC > 0 AND AGECPC > 0 AND ESTCPC NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CPO codes are text and must be non-blank.
            Sql_Is = "IF OBJECT_ID('CPO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CPO DROP CONSTRAINT CPO_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CPO WITH NOCHECK ADD CONSTRAINT CPO_RESTRICCIONES CHECK (CODCPO > '')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Supplier orders accept only the 'PE' prefix, matching SERCPP.
            Sql_Is = "IF OBJECT_ID('CPP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CPP DROP CONSTRAINT CPP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CPP WITH NOCHECK ADD CONSTRAINT CPP_RESTRICCIONES CHECK (SUBSTRING(DOCCPP,1,2) IN ('PE') AND TIPCPP > '' AND NUMCPP > 0 AND NUMCPP < 9999999 AND PROCPP > 0 AND DIECPP > 0 AND FPACPP > 0 AND ESTCPP NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CPR allows a negative supplier (PROCPR <> 0), while its counterpart CAR allows a
            ' negative client.
            Sql_Is = "IF OBJECT_ID('CPR_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CPR DROP CONSTRAINT CPR_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CPR WITH NOCHECK ADD CONSTRAINT CPR_RESTRICCIONES CHECK (DOCCPR > '' AND TIPCPR > '' AND CDPCPR > 0 AND NRCCPR > 0 AND PROCPR <> 0 AND FPACPR > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CPT needs a positive CLVCPT.
            Sql_Is = "IF OBJECT_ID('CPT_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CPT DROP CONSTRAINT CPT_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CPT WITH NOCHECK ADD CONSTRAINT CPT_RESTRICCIONES CHECK (CLVCPT > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Quote headers use prefix 'PR', matching SERCRC.
            Sql_Is = "IF OBJECT_ID('CRC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CRC DROP CONSTRAINT CRC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CRC WITH NOCHECK ADD CONSTRAINT CRC_RESTRICCIONES CHECK (SUBSTRING(DOCCRC,1,2) IN ('PR') AND TIPCRC > '' AND NUMCRC > 0 AND NUMCRC < 9999999 AND CLICRC > 0 AND DIECRC > 0 AND FPACRC > 0 AND AGECRC > 0 AND ESTCRC NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CRE needs a non-blank BDECRE and a positive NRECRE.
            Sql_Is = "IF OBJECT_ID('CRE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CRE DROP CONSTRAINT CRE_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CRE WITH NOCHECK ADD CONSTRAINT CRE_RESTRICCIONES CHECK (BDECRE > '' AND NRECRE > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The supplier-side quote header, with prefix 'PR' like SERCRP.
            Sql_Is = "IF OBJECT_ID('CRP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CRP DROP CONSTRAINT CRP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CRP WITH NOCHECK ADD CONSTRAINT CRP_RESTRICCIONES CHECK (SUBSTRING(DOCCRP,1,2) IN ('PR') AND TIPCRP > '' AND NUMCRP > 0 AND NUMCRP < 9999999 AND PROCRP > 0 AND DIECRP > 0 AND FPACRP > 0 AND ESTCRP NOT IN ('', ' ') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CRR needs positive number and supplier.
            Sql_Is = "IF OBJECT_ID('CRR_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CRR DROP CONSTRAINT CRR_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE CRR WITH NOCHECK ADD CONSTRAINT CRR_RESTRICCIONES CHECK (NUMCRR > 0 AND PROCRR > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DFC_RESTRICCIONES is dropped and added again further down with the same definition.
            ' The later pair decides what is stored, so an edit must be made in both places.
            Sql_Is = "IF OBJECT_ID('DFC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DFC DROP CONSTRAINT DFC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' UNIDFC only has to be non-zero, so negative units pass. LINDFC has an upper bound of
            ' 9999998 and no lower bound.
            Sql = "ALTER TABLE DFC WITH NOCHECK ADD CONSTRAINT DFC_RESTRICCIONES CHECK (DOCDFC > '' AND TIPDFC > '' AND CDCDFC > 0 AND CODDFC > '' AND UNIDFC <> 0 AND LINDFC < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Same for DFP_RESTRICCIONES, which is refreshed again after the DAC block.
            Sql_Is = "IF OBJECT_ID('DFP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DFP DROP CONSTRAINT DFP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DFP WITH NOCHECK ADD CONSTRAINT DFP_RESTRICCIONES CHECK (DOCDFP > '' AND TIPDFP > '' AND CDPDFP > 0 AND CODDFP > '' AND UNIDFP <> 0 AND LINDFP < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Entry lines need type, a positive entry number and an account. FK_DAS_CAS and
            ' FK_DAS_MAE below tie them to their header and account.
            Sql_Is = "IF OBJECT_ID('DAS_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DAS DROP CONSTRAINT DAS_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DAS WITH NOCHECK ADD CONSTRAINT DAS_RESTRICCIONES CHECK (TIPDAS > '' AND ASIDAS > 0 AND CUEDAS > '')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DDCTC lines need a non-blank model; FK_DDCTC_MODE ties MODDDCTC to MODE.
            Sql_Is = "IF OBJECT_ID('DDCTC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DDCTC DROP CONSTRAINT DDCTC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DDCTC WITH NOCHECK ADD CONSTRAINT DDCTC_RESTRICCIONES CHECK (DOCDDCTC > '' AND TIPDDCTC > '' AND SERDDCTC > '' AND NUMDDCTC > 0 AND MODDDCTC > '' AND ALMDDCTC > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DDPTC lines have no model key in this method, only the header key FK_DDPTC_CDPTC.
            Sql_Is = "IF OBJECT_ID('DDPTC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DDPTC DROP CONSTRAINT DDPTC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DDPTC WITH NOCHECK ADD CONSTRAINT DDPTC_RESTRICCIONES CHECK (DOCDDPTC > '' AND TIPDDPTC > '' AND SERDDPTC > '' AND NUMDDPTC > 0 AND MODDDPTC > '' AND ALMDDPTC > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DF1 and DF2 share one rule shape and tie to CFA through keys built from CFA, TIP and
            ' DOC.
            Sql_Is = "IF OBJECT_ID('DF1_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DF1 DROP CONSTRAINT DF1_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DF1 WITH NOCHECK ADD CONSTRAINT DF1_RESTRICCIONES CHECK (DOCDF1 > '' AND TIPDF1 > '' AND CFADF1 > 0 AND CODDF1 > '')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Same as DF1, on the DF2 columns.
            Sql_Is = "IF OBJECT_ID('DF2_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DF2 DROP CONSTRAINT DF2_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DF2 WITH NOCHECK ADD CONSTRAINT DF2_RESTRICCIONES CHECK (DOCDF2 > '' AND TIPDF2 > '' AND CFADF2 > 0 AND CODDF2 > '')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DF3 adds a quantity-or-weight test to the DF1 shape.
            Sql_Is = "IF OBJECT_ID('DF3_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DF3 DROP CONSTRAINT DF3_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Each line needs a non-zero quantity or a non-zero weight; both zero is rejected.
            Sql = "ALTER TABLE DF3 WITH NOCHECK ADD CONSTRAINT DF3_RESTRICCIONES CHECK (DOCDF3 > '' AND TIPDF3 > '' AND CFADF3 > 0 AND CODDF3 > '' AND (CANDF3 <> 0 OR PESDF3 <> 0))"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DF5 repeats the DF3 rule on its own columns.
            Sql_Is = "IF OBJECT_ID('DF5_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DF5 DROP CONSTRAINT DF5_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DF5 WITH NOCHECK ADD CONSTRAINT DF5_RESTRICCIONES CHECK (DOCDF5 > '' AND TIPDF5 > '' AND CFADF5 > 0 AND CODDF5 > '' AND (CANDF5 <> 0 OR PESDF5 <> 0))"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' These four tables follow the KOUARTCLI setting; the five in the next loop follow
            ' KOUARTPRO. The rule name is built from the table prefix, and the KOU, CAN, PES and
            ' TEX columns are found by appending that prefix.
            For I = 1 To 4
                ' The prefix drives every name. Example: I = 3 gives "DAC", so the rule is
                ' DAC_RESTRICCIONES_UNIDADES_PESO over KOUDAC, PESDAC and CANDAC.
                Select Case I
                    Case 1 : Sql_Is = "DRC"
                    Case 2 : Sql_Is = "DPC"
                    Case 3 : Sql_Is = "DAC"
                    Case 4 : Sql_Is = "DFC"
                End Select
                ' The rule is dropped whatever the setting. A value other than "S" or "A"
                ' therefore leaves the table with no unit/weight rule.
                Sql_Es = "IF OBJECT_ID('" & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO','C') IS NOT NULL ALTER TABLE " & Sql_Is & " DROP CONSTRAINT " & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO"
                ' Sql_No is emptied before each call because it is passed as the connection
                ' argument.
                Sql_No = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                ' Par is read on each pass, so the four tables get the same setting. Example under
                ' "S": KOU 'U', CAN 4, PES 0 passes; KOU 'U', PES 1.5 fails; KOU 'K', CAN 0, PES 2
                ' passes.
                If Par("KOUARTCLI") = "S" Then
                    ' Under "S" a unit line must carry no weight and a weight line no quantity. A
                    ' KOU value other than 'U' or 'K' is rejected.
                    Sql_Es = "ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT " & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO CHECK " &
                        " ( (KOU" & Sql_Is & " = 'U' AND PES" & Sql_Is & " = 0) OR " &
                        "(KOU" & Sql_Is & " = 'K' AND CAN" & Sql_Is & " = 0)) "
                    Sql_No = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                End If
                ' Under "A" a unit line needs a quantity and a weight line a weight, and a line
                ' with both zero is always accepted. DPC gets no rule under "A".
                If Par("KOUARTCLI") = "A" And Sql_Is <> "DPC" Then
                    ' Example under "A": KOU 'U', CAN 0, PES 5 fails all three branches and is
                    ' rejected; KOU 'U', CAN 3 passes whatever the weight; CAN 0 and PES 0 pass
                    ' through the last branch.
                    Sql_Es = "ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT " & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO CHECK " &
                        " ( (KOU" & Sql_Is & " = 'U' AND CAN" & Sql_Is & " <> 0) OR " &
                        "(KOU" & Sql_Is & " = 'K' AND PES" & Sql_Is & " <> 0) OR (CAN" & Sql_Is & " = 0 AND PES" & Sql_Is & " = 0)) "
                    Sql_No = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                End If
            Next I
            ' The supplier-side tables plus DMO follow KOUARTPRO. The drop runs for each table
            ' before the setting is read.
            For I = 1 To 5
                Select Case I
                    Case 1 : Sql_Is = "DRP"
                    Case 2 : Sql_Is = "DPP"
                    Case 3 : Sql_Is = "DAP"
                    Case 4 : Sql_Is = "DFP"
                    Case 5 : Sql_Is = "DMO"
                End Select
                Sql_Es = "IF OBJECT_ID('" & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO','C') IS NOT NULL ALTER TABLE " & Sql_Is & " DROP CONSTRAINT " & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO"
                Sql_No = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                ' Under "S", DMO gets the strict split, while the others may also pass through a
                ' filled TEX column. Example for DRP: KOU 'U', PES 2, TEX 'note' passes; without
                ' text it fails.
                If Par("KOUARTPRO") = "S" Then
                    ' DMO has no TEX exemption, so every movement line must obey the unit/weight
                    ' split.
                    If Sql_Is = "DMO" Then
                        Sql_Es = "ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT " & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO CHECK " &
                            " ( (KOU" & Sql_Is & " = 'U' AND PES" & Sql_Is & " = 0) OR " &
                            "(KOU" & Sql_Is & " = 'K' AND CAN" & Sql_Is & " = 0) ) "
                        Sql_No = ""
                        Mensajeerror = False
                        Hayerror = True
                        Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                    Else
                        ' Same as the "S" rule for the other tables, except that any line with
                        ' non-empty TEX text passes regardless of quantity and weight.
                        Sql_Es = "ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT " & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO CHECK " &
                            " ( (KOU" & Sql_Is & " = 'U' AND PES" & Sql_Is & " = 0) OR " &
                            "(KOU" & Sql_Is & " = 'K' AND CAN" & Sql_Is & " = 0) OR (ISNULL(TEX" & Sql_Is & ",'') <> '') ) "
                        ' Sql_No is emptied again before the add, for the same reason as before
                        ' the drop.
                        Sql_No = ""
                        Mensajeerror = False
                        Hayerror = True
                        Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                    End If
                End If
                ' DPP gets no rule under "A".
                If Par("KOUARTPRO") = "A" And Sql_Is <> "DPP" Then
                    ' Same "A" rule as on the client side. Example for DMO: KOU 'K', PES 0, CAN 4
                    ' is rejected.
                    Sql_Es = "ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT " & Sql_Is & "_RESTRICCIONES_UNIDADES_PESO CHECK " &
                        " ( (KOU" & Sql_Is & " = 'U' AND CAN" & Sql_Is & " <> 0) OR " &
                        "(KOU" & Sql_Is & " = 'K' AND PES" & Sql_Is & " <> 0) OR (CAN" & Sql_Is & " = 0 AND PES" & Sql_Is & " = 0)) "
                    Sql_No = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                End If
            Next I

            ' Both branches use the same rule name, so switching fruit-and-vegetable mode changes
            ' the stored rule on the next run.
            If Glo_FrutasVerduras Then
                Sql_Is = "IF OBJECT_ID('DAC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DAC DROP CONSTRAINT DAC_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' In fruit-and-vegetable mode DAC lines must say 'K' or 'U'. A NULL KOUDAC still
                ' passes, because the comparison is unknown.
                Sql = "ALTER TABLE DAC WITH NOCHECK ADD CONSTRAINT DAC_RESTRICCIONES CHECK (DOCDAC > '' AND TIPDAC > '' AND CDCDAC > 0 AND CODDAC > '' AND UNIDAC <> 0 AND KOUDAC IN ('K','U') AND LINDAC < 9999999)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            Else
                ' The drop is the same in both branches; only the presence of the KOUDAC test
                ' differs.
                Sql_Is = "IF OBJECT_ID('DAC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DAC DROP CONSTRAINT DAC_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' Outside fruit-and-vegetable mode the DAC rule keeps the common line shape:
                ' positive header number, non-blank item, non-zero units and a line number under
                ' 9999999.
                Sql = "ALTER TABLE DAC WITH NOCHECK ADD CONSTRAINT DAC_RESTRICCIONES CHECK (DOCDAC > '' AND TIPDAC > '' AND CDCDAC > 0 AND CODDAC > '' AND UNIDAC <> 0 AND LINDAC < 9999999)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' This second refresh of DFC_RESTRICCIONES is the one whose definition stays after a
            ' run.
            Sql_Is = "IF OBJECT_ID('DFC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DFC DROP CONSTRAINT DFC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DFC WITH NOCHECK ADD CONSTRAINT DFC_RESTRICCIONES CHECK (DOCDFC > '' AND TIPDFC > '' AND CDCDFC > 0 AND CODDFC > '' AND UNIDFC <> 0 AND LINDFC < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Likewise the stored DFP_RESTRICCIONES comes from this pair.
            Sql_Is = "IF OBJECT_ID('DFP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DFP DROP CONSTRAINT DFP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DFP WITH NOCHECK ADD CONSTRAINT DFP_RESTRICCIONES CHECK (DOCDFP > '' AND TIPDFP > '' AND CDPDFP > 0 AND CODDFP > '' AND UNIDFP <> 0 AND LINDFP < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DAP follows the line shape with CDPDAP as the header number.
            Sql_Is = "IF OBJECT_ID('DAP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DAP DROP CONSTRAINT DAP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DAP WITH NOCHECK ADD CONSTRAINT DAP_RESTRICCIONES CHECK (DOCDAP > '' AND TIPDAP > '' AND CDPDAP > 0 AND CODDAP > '' AND UNIDAP <> 0 AND LINDAP < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Each pass drops the box rule of one line table and re-adds it only for the companies
            ' selected below.
            For I = 1 To 9
                Select Case I
                    Case 1 : Sql_Is = "DRC"
                    Case 2 : Sql_Is = "DPC"
                    Case 3 : Sql_Is = "DAC"
                    Case 4 : Sql_Is = "DFC"
                    Case 5 : Sql_Is = "DRP"
                    Case 6 : Sql_Is = "DPP"
                    Case 7 : Sql_Is = "DAP"
                    Case 8 : Sql_Is = "DFP"
                    Case 9 : Sql_Is = "DFP"
                End Select

                ' The drop runs for every company, so the box rule disappears as soon as the
                ' company test stops matching.
                Sql_Es = "IF OBJECT_ID('" & Sql_Is & "_RESTRICCIONES_CAJAS','C') IS NOT NULL ALTER TABLE " & Sql_Is & " DROP CONSTRAINT " & Sql_Is & "_RESTRICCIONES_CAJAS"
                Sql_No = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)

                ' The box rule applies only when one of the first group of companies matches and
                ' none of the second group does. Every run drops the rule first, so a company
                ' outside this condition ends up without it.
                If (Empresa("NAVALON") Or Empresa("ENGUERA") Or Empresa("VALLEFRI") Or Empresa("PINAFORM") Or Empresa("DIGARMA") Or Empresa("DATOS7") _
                    Or Empresa("DATOS10") Or Empresa("SOFYSQL") Or Empresa("FALLA") Or Empresa("DIGITEC") Or Empresa("ABEL")) _
                    AndAlso (Not Empresa("FLOR") And Not Empresa("CENEFAS") And Not Empresa("DECORPLA") And Not Empresa("FRUTALME") And Not Empresa("BOREAS") _
                    And Not Empresa("MAEZTU") And Not Empresa("AGRIDIV") And Not Empresa("CELDA") And Not Empresa("PROFESA") And Not Empresa("CCH0") And Not Empresa("METALTEX")) Then
                    ' The box count must agree with quantity divided by units per box to within
                    ' one box, in absolute value. UNICAJ 0 is read as 1, so there is no division
                    ' by zero. Example: CAN 24, UNICAJ 12 gives 2, so ABS(CAJ) must lie strictly
                    ' between 1 and 3. A NULL CAJ is read as 0.
                    Sql_Es = "ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT " & Sql_Is & "_RESTRICCIONES_CAJAS CHECK ( ABS ( ABS(ISNULL(CAJ" & Sql_Is & ",0)) - ABS(CAN" & Sql_Is & "/CASE WHEN UNICAJ" & Sql_Is & " = 0 THEN 1 ELSE UNICAJ" & Sql_Is & " END) ) < 1 )"
                    Sql_No = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                End If
            Next I
            ' DHO lines need a positive CHODHO; FK_DHO_CHO below ties it to CHO.
            Sql_Is = "IF OBJECT_ID('DHO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DHO DROP CONSTRAINT DHO_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DHO WITH NOCHECK ADD CONSTRAINT DHO_RESTRICCIONES CHECK (CHODHO > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' CINCAJ is always refreshed.
            Sql_Is = "IF OBJECT_ID('CINCAJ_RESTRICCIONES','C') IS NOT NULL ALTER TABLE CINCAJ DROP CONSTRAINT CINCAJ_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' CODCINCAJ and ENTCINCAJ are string ranges ('2' to '9' and '0' to '9'). ESTCINCAJ
            ' must be one of P, R, C or X.
            Sql = "ALTER TABLE CINCAJ WITH NOCHECK ADD CONSTRAINT CINCAJ_RESTRICCIONES CHECK (PEDCINCAJ > 0 AND CODCINCAJ >= '2' AND CODCINCAJ <= '9' AND ESTCINCAJ IN ('P','R','C','X')  AND ENTCINCAJ >= '0' AND ENTCINCAJ <= '9')"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DIE ignores Haz_Susti_Tablas, like CLI; the composite DIE keys below depend on its
            ' (CLIDIE, CODDIE) pair.
            If Not Se_Sustituye_Tabla("DIE") Then
                Sql_Is = "IF OBJECT_ID('DIE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DIE DROP CONSTRAINT DIE_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE DIE WITH NOCHECK ADD CONSTRAINT DIE_RESTRICCIONES CHECK (CLIDIE > 0 AND CODDIE > 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' DIP follows the Haz_Susti_Tablas pattern; the supplier-address keys further down
            ' test it the same way.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("DIP") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('DIP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DIP DROP CONSTRAINT DIP_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' PRODIP only has to be non-zero, matching the PRO rule, which also allows
                ' negative supplier codes.
                Sql = "ALTER TABLE DIP WITH NOCHECK ADD CONSTRAINT DIP_RESTRICCIONES CHECK (PRODIP <> 0 AND CODDIP > 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' The DMO rule is always refreshed; the warehouse setting only chooses its text.
            Sql_Is = "IF OBJECT_ID('DMO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT DMO_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)

            ' Same switch as for ALM. Origin and destination warehouses are compared as text or as
            ' numbers to match how the codes are stored.
            If InStr(Accesos_Varios, "ALMACENALFA=1") > 0 Then
                ' With text warehouses the origin (AORDMO) and destination (ADEDMO) must be
                ' non-empty.
                Sql = "ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT DMO_RESTRICCIONES CHECK (DOCDMO > '' AND TIPDMO > '' AND NUMDMO > 0 AND CODDMO > '' AND AORDMO <> '' AND ADEDMO <> '' )"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            Else
                ' With numeric warehouses they must be non-zero, so negatives pass here although
                ' the ALM rule asks for positive codes.
                Sql = "ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT DMO_RESTRICCIONES CHECK (DOCDMO > '' AND TIPDMO > '' AND NUMDMO > 0 AND CODDMO > '' AND AORDMO <> 0 AND ADEDMO <> 0 )"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' DPC follows the common line shape.
            Sql_Is = "IF OBJECT_ID('DPC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DPC DROP CONSTRAINT DPC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DPC WITH NOCHECK ADD CONSTRAINT DPC_RESTRICCIONES CHECK (DOCDPC > '' AND TIPDPC > '' AND CDCDPC > 0 AND CODDPC > '' AND UNIDPC <> 0 AND LINDPC < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' Every line-total rule is dropped unconditionally before RESTOTLIN is read. Turning
            ' the setting off therefore removes them on the next run, and turning it on re-adds
            ' them with the current tolerance.
            Sql_Is = "IF OBJECT_ID('DRC_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DRC DROP CONSTRAINT DRC_RESTRICCIONES_TOTLINEA"
            ' Sql serves as the empty connection argument for these drops and is emptied before
            ' each one.
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Each of the eleven line tables that can carry a line-total rule gets the same
            ' conditional drop, one at a time.
            Sql_Is = "IF OBJECT_ID('DPC_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DPC DROP CONSTRAINT DPC_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DAC_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DAC DROP CONSTRAINT DAC_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DFC_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DFC DROP CONSTRAINT DFC_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DRP_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DRP DROP CONSTRAINT DRP_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DPP_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DPP DROP CONSTRAINT DPP_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DAP_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DAP DROP CONSTRAINT DAP_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DFP_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DFP DROP CONSTRAINT DFP_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DDCTC_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DDCTC DROP CONSTRAINT DDCTC_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('DDPTC_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DDPTC DROP CONSTRAINT DDPTC_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' The DMO drop completes the set; the RESTOTLIN branch below adds back eight rules
            ' plus a simpler DMO rule, and nothing is added to DDCTC or DDPTC.
            Sql_Is = "IF OBJECT_ID('DMO_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT DMO_RESTRICCIONES_TOTLINEA"
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Nothing below re-adds a dropped total rule unless RESTOTLIN is "S".
            If Par("RESTOTLIN") = "S" Then
                ' The tolerance depends on the DEC setting. With 4 or more the rule accepts a
                ' difference under 0.5; otherwise under 0.05.
                If CShort(Valor(Par("DEC"))) >= 4 Then
                    ' The tolerance is spliced into the SQL as text. Example: DEC 4 gives "... <
                    ' 0.5", so a total of 23.9 against a computed 23.5 passes; with DEC 2 the
                    ' bound is 0.05 and it fails.
                    Sql_Si = "0.5"
                Else
                    Sql_Si = "0.05"
                End If
                ' The line total must match the recomputed total within Sql_Si. Unit lines ('U',
                ' blank or NULL KOU) use CAN times UNI, with UNI 0 read as 1. Weight lines ('K')
                ' use PES instead. The price then takes three cascading percentage discounts, plus
                ' CAN or PES times TASA. Example: CAN 10, UNI 0, PRE 2.5, DT1 10, DT2 0, DT3 0,
                ' TASA 0.1 gives 10*1*2.5*0.9 + 10*0.1 = 23.5. TOT must then lie strictly between
                ' 23.45 and 23.55 when Sql_Si is 0.05. A KOU value other than these fails both
                ' branches and is rejected.
                Sql = "ALTER TABLE DRC WITH NOCHECK ADD CONSTRAINT DRC_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDRC,'U') IN ('U',' ') AND ABS(TOTDRC - ((CANDRC * CASE UNIDRC WHEN 0 THEN 1.0 ELSE UNIDRC END * PREDRC * (1-DT1DRC/100.0) * (1-DT2DRC/100.0) * (1-DT3DRC/100.0)) + (CANDRC * ISNULL(TASADRC,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDRC,'U') = 'K' AND ABS(TOTDRC - ((PESDRC * PREDRC * (1-DT1DRC/100.0) * (1-DT2DRC/100.0) * (1-DT3DRC/100.0)) + (PESDRC * ISNULL(TASADRC,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' Weight example for DPC: KOU 'K', PES 2.5, PRE 4, DT1 10, DT2 5, DT3 0, TASA NULL
                ' gives 2.5*4*0.9*0.95 + 0 = 8.55, so TOT must lie strictly between 8.50 and 8.60
                ' with a tolerance of 0.05.
                Sql = "ALTER TABLE DPC WITH NOCHECK ADD CONSTRAINT DPC_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDPC,'U') IN ('U',' ') AND ABS(TOTDPC - ((CANDPC * CASE UNIDPC WHEN 0 THEN 1.0 ELSE UNIDPC END * PREDPC * (1-DT1DPC/100.0) * (1-DT2DPC/100.0) * (1-DT3DPC/100.0)) + (CANDPC * ISNULL(TASADPC,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDPC,'U') = 'K' AND ABS(TOTDPC - ((PESDPC * PREDPC * (1-DT1DPC/100.0) * (1-DT2DPC/100.0) * (1-DT3DPC/100.0)) + (PESDPC * ISNULL(TASADPC,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' The same formula on DAC columns. A NULL TASADAC counts as 0, but a NULL discount
                ' or price makes the check unknown, and the row passes.
                Sql = "ALTER TABLE DAC WITH NOCHECK ADD CONSTRAINT DAC_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDAC,'U') IN ('U',' ') AND ABS(TOTDAC - ((CANDAC * CASE UNIDAC WHEN 0 THEN 1.0 ELSE UNIDAC END * PREDAC * (1-DT1DAC/100.0) * (1-DT2DAC/100.0) * (1-DT3DAC/100.0)) + (CANDAC * ISNULL(TASADAC,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDAC,'U') = 'K' AND ABS(TOTDAC - ((PESDAC * PREDAC * (1-DT1DAC/100.0) * (1-DT2DAC/100.0) * (1-DT3DAC/100.0)) + (PESDAC * ISNULL(TASADAC,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' DFC gets the same total rule; KOU ' ' is read as a unit line, like 'U'.
                Sql = "ALTER TABLE DFC WITH NOCHECK ADD CONSTRAINT DFC_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDFC,'U') IN ('U',' ') AND ABS(TOTDFC - ((CANDFC * CASE UNIDFC WHEN 0 THEN 1.0 ELSE UNIDFC END * PREDFC * (1-DT1DFC/100.0) * (1-DT2DFC/100.0) * (1-DT3DFC/100.0)) + (CANDFC * ISNULL(TASADFC,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDFC,'U') = 'K' AND ABS(TOTDFC - ((PESDFC * PREDFC * (1-DT1DFC/100.0) * (1-DT2DFC/100.0) * (1-DT3DFC/100.0)) + (PESDFC * ISNULL(TASADFC,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' The supplier-side tables DRP, DPP, DAP and DFP receive the identical formula on
                ' their own columns.
                Sql = "ALTER TABLE DRP WITH NOCHECK ADD CONSTRAINT DRP_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDRP,'U') IN ('U',' ') AND ABS(TOTDRP - ((CANDRP * CASE UNIDRP WHEN 0 THEN 1.0 ELSE UNIDRP END * PREDRP * (1-DT1DRP/100.0) * (1-DT2DRP/100.0) * (1-DT3DRP/100.0)) + (CANDRP * ISNULL(TASADRP,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDRP,'U') = 'K' AND ABS(TOTDRP - ((PESDRP * PREDRP * (1-DT1DRP/100.0) * (1-DT2DRP/100.0) * (1-DT3DRP/100.0)) + (PESDRP * ISNULL(TASADRP,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' Same formula on DPP columns.
                Sql = "ALTER TABLE DPP WITH NOCHECK ADD CONSTRAINT DPP_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDPP,'U') IN ('U',' ') AND ABS(TOTDPP - ((CANDPP * CASE UNIDPP WHEN 0 THEN 1.0 ELSE UNIDPP END * PREDPP * (1-DT1DPP/100.0) * (1-DT2DPP/100.0) * (1-DT3DPP/100.0)) + (CANDPP * ISNULL(TASADPP,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDPP,'U') = 'K' AND ABS(TOTDPP - ((PESDPP * PREDPP * (1-DT1DPP/100.0) * (1-DT2DPP/100.0) * (1-DT3DPP/100.0)) + (PESDPP * ISNULL(TASADPP,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' Same formula on DAP columns.
                Sql = "ALTER TABLE DAP WITH NOCHECK ADD CONSTRAINT DAP_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDAP,'U') IN ('U',' ') AND ABS(TOTDAP - ((CANDAP * CASE UNIDAP WHEN 0 THEN 1.0 ELSE UNIDAP END * PREDAP * (1-DT1DAP/100.0) * (1-DT2DAP/100.0) * (1-DT3DAP/100.0)) + (CANDAP * ISNULL(TASADAP,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDAP,'U') = 'K' AND ABS(TOTDAP - ((PESDAP * PREDAP * (1-DT1DAP/100.0) * (1-DT2DAP/100.0) * (1-DT3DAP/100.0)) + (PESDAP * ISNULL(TASADAP,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' Same formula on DFP columns.
                Sql = "ALTER TABLE DFP WITH NOCHECK ADD CONSTRAINT DFP_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDFP,'U') IN ('U',' ') AND ABS(TOTDFP - ((CANDFP * CASE UNIDFP WHEN 0 THEN 1.0 ELSE UNIDFP END * PREDFP * (1-DT1DFP/100.0) * (1-DT2DFP/100.0) * (1-DT3DFP/100.0)) + (CANDFP * ISNULL(TASADFP,0)))) < " & Sql_Si & ")  OR (ISNULL(KOUDFP,'U') = 'K' AND ABS(TOTDFP - ((PESDFP * PREDFP * (1-DT1DFP/100.0) * (1-DT2DFP/100.0) * (1-DT3DFP/100.0)) + (PESDFP * ISNULL(TASADFP,0)))) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

                ' The same drop ran before the RESTOTLIN test, so here it normally finds nothing;
                ' it leaves the name free for the add that follows.
                Sql_Is = "IF OBJECT_ID('DMO_RESTRICCIONES_TOTLINEA','C') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT DMO_RESTRICCIONES_TOTLINEA"
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Stock-movement lines have no discounts or tax term. TOT must equal CAN*UPC for
                ' unit lines, or PES*UPC for weight lines, within the same tolerance. Example: CAN
                ' 3, UPC 1.2 requires TOT near 3.6.
                Sql = "ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT DMO_RESTRICCIONES_TOTLINEA CHECK ((ISNULL(KOUDMO,'U') IN ('U',' ') AND ABS(TOTDMO - (CANDMO * UPCDMO)) < " & Sql_Si & ")  OR (ISNULL(KOUDMO,'U') = 'K' AND ABS(TOTDMO - (PESDMO * UPCDMO)) < " & Sql_Si & "))"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            End If

            ' DPP follows the common line shape, with CDPDPP as its header number.
            Sql_Is = "IF OBJECT_ID('DPP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DPP DROP CONSTRAINT DPP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DPP WITH NOCHECK ADD CONSTRAINT DPP_RESTRICCIONES CHECK (DOCDPP > '' AND TIPDPP > '' AND CDPDPP > 0 AND CODDPP > '' AND UNIDPP <> 0 AND LINDPP < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DRC follows the common line shape.
            Sql_Is = "IF OBJECT_ID('DRC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DRC DROP CONSTRAINT DRC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DRC WITH NOCHECK ADD CONSTRAINT DRC_RESTRICCIONES CHECK (DOCDRC > '' AND TIPDRC > '' AND CDCDRC > 0 AND CODDRC > '' AND UNIDRC <> 0 AND LINDRC < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' DRP follows the common line shape.
            Sql_Is = "IF OBJECT_ID('DRP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DRP DROP CONSTRAINT DRP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE DRP WITH NOCHECK ADD CONSTRAINT DRP_RESTRICCIONES CHECK (DOCDRP > '' AND TIPDRP > '' AND CDPDRP > 0 AND CODDRP > '' AND UNIDRP <> 0 AND LINDRP < 9999999)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' FAM is skipped when replaced. FK_ART_FAM below depends on FAM as well as ART.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("FAM") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('FAM_RESTRICCIONES','C') IS NOT NULL ALTER TABLE FAM DROP CONSTRAINT FAM_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE FAM WITH NOCHECK ADD CONSTRAINT FAM_RESTRICCIONES CHECK (CODFAM > 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' FPA ignores Haz_Susti_Tablas. Many payment-method keys below test FPA replacement
            ' the same way.
            If Not Se_Sustituye_Tabla("FPA") Then
                Sql_Is = "IF OBJECT_ID('FPA_RESTRICCIONES','C') IS NOT NULL ALTER TABLE FPA DROP CONSTRAINT FPA_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                ' ESTFPA is compared as a string range from 'A' to 'Y' in collation order, so 'Z'
                ' is rejected.
                Sql = "ALTER TABLE FPA WITH NOCHECK ADD CONSTRAINT FPA_RESTRICCIONES CHECK (CODFPA > 0 AND ESTFPA >= 'A' AND ESTFPA <= 'Y')"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' MAE codes are text (CLVMAE) and must be non-blank; many account keys below reference
            ' them.
            If Not Se_Sustituye_Tabla("MAE") Then
                Sql_Is = "IF OBJECT_ID('MAE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE MAE DROP CONSTRAINT MAE_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE MAE WITH NOCHECK ADD CONSTRAINT MAE_RESTRICCIONES CHECK (CLVMAE > '')"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' OPE codes are positive; FK_CHO_OPE below ties CHO to them.
            Sql_Is = "IF OBJECT_ID('OPE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE OPE DROP CONSTRAINT OPE_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE OPE WITH NOCHECK ADD CONSTRAINT OPE_RESTRICCIONES CHECK (CODOPE > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' PAG needs every part of its key filled in or positive.
            Sql_Is = "IF OBJECT_ID('PAG_RESTRICCIONES','C') IS NOT NULL ALTER TABLE PAG DROP CONSTRAINT PAG_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE PAG WITH NOCHECK ADD CONSTRAINT PAG_RESTRICCIONES CHECK (DOCPAG > '' AND TIPPAG > '' AND CDPPAG > 0 AND NRCPAG > 0 AND ORDPAG > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' PRA needs a positive CODPRA.
            Sql_Is = "IF OBJECT_ID('PRA_RESTRICCIONES','C') IS NOT NULL ALTER TABLE PRA DROP CONSTRAINT PRA_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE PRA WITH NOCHECK ADD CONSTRAINT PRA_RESTRICCIONES CHECK (CODPRA > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)


            ' PRE needs an account and a positive year.
            Sql_Is = "IF OBJECT_ID('PRE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE PRE DROP CONSTRAINT PRE_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE PRE WITH NOCHECK ADD CONSTRAINT PRE_RESTRICCIONES CHECK (CUEPRE > '' AND ANOPRE > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' PRF mirrors CLF on the supplier side.
            Sql_Is = "IF OBJECT_ID('PRF_RESTRICCIONES','C') IS NOT NULL ALTER TABLE PRF DROP CONSTRAINT PRF_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE PRF WITH NOCHECK ADD CONSTRAINT PRF_RESTRICCIONES CHECK (PROPRF > 0 AND FAMPRF > 0)"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' PRM allows negative suppliers, like PRO, and needs a non-blank item.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRM") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('PRM_RESTRICCIONES','C') IS NOT NULL ALTER TABLE PRM DROP CONSTRAINT PRM_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE PRM WITH NOCHECK ADD CONSTRAINT PRM_RESTRICCIONES CHECK (PROPRM <> 0 AND ARTPRM > '')"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' PRO is gated by Haz_Susti_Tablas; the PRO keys below repeat the same test.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRO") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('PRO_RESTRICCIONES','C') IS NOT NULL ALTER TABLE PRO DROP CONSTRAINT PRO_RESTRICCIONES"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
                Sql = "ALTER TABLE PRO WITH NOCHECK ADD CONSTRAINT PRO_RESTRICCIONES CHECK (CODPRO <> 0)"
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)
            End If

            ' The ART–FAM key is reset to True and tested here on its own, separately from the ART
            ' rule blocks.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                ' The key needs both tables, so it is skipped if either ART or FAM is replaced.
                If Se_Sustituye_Tabla("ART") Or Se_Sustituye_Tabla("FAM") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' Foreign keys use the opposite pattern: add only if no object of type 'F' with
                ' this name exists. An existing key is left as it is, so a changed definition
                ' needs an explicit drop first. WITH NOCHECK leaves existing orphan rows in place.
                ' NO ACTION makes deleting or re-keying a still-referenced FAM row fail.
                Sql_Is = "IF OBJECT_ID('FK_ART_FAM','F') IS NULL ALTER TABLE ART WITH NOCHECK ADD CONSTRAINT FK_ART_FAM FOREIGN KEY (FAMART) REFERENCES FAM (CODFAM)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                ' Sql is "" here and goes in as the connection argument; the statement itself is
                ' in Sql_Is.
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' FK_CHO_OPE has no replacement test and is added on every run where it is missing.
            Sql_Is = "IF OBJECT_ID('FK_CHO_OPE','F') IS NULL ALTER TABLE CHO WITH NOCHECK ADD CONSTRAINT FK_CHO_OPE FOREIGN KEY (OPECHO) REFERENCES OPE (CODOPE)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            If Not Se_Sustituye_Tabla("CLI") Then
                ' Everything in this block, including keys that point at other tables, is added
                ' only when CLI is not replaced.
                Sql_Is = "IF OBJECT_ID('FK_AGV_CLI','F') IS NULL ALTER TABLE AGV WITH NOCHECK ADD CONSTRAINT FK_AGV_CLI FOREIGN KEY (CLIAGV) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' TLV rows must name an existing client.
                Sql_Is = "IF OBJECT_ID('FK_TLV_CLI','F') IS NULL ALTER TABLE TLV WITH NOCHECK ADD CONSTRAINT FK_TLV_CLI FOREIGN KEY (CLITLV) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' HTLV gets the same client key.
                Sql_Is = "IF OBJECT_ID('FK_HTLV_CLI','F') IS NULL ALTER TABLE HTLV WITH NOCHECK ADD CONSTRAINT FK_HTLV_CLI FOREIGN KEY (CLIHTLV) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' This key and FK_CLI_DIE are removed on every run where CLI is not replaced, and
                ' nothing here adds them back.
                Sql_Is = "IF OBJECT_ID('FK_HCLI_CLI','F') IS NOT NULL ALTER TABLE HCLI DROP CONSTRAINT FK_HCLI_CLI "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The item history key also needs ART to be kept, so it is nested inside both
                ' tests.
                If Not Se_Sustituye_Tabla("ART") Then
                    Sql_Is = "IF OBJECT_ID('FK_HART_ART','F') IS NULL ALTER TABLE HART WITH NOCHECK ADD CONSTRAINT FK_HART_ART FOREIGN KEY (ARTHART) REFERENCES ART (CODART)" &
                        "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                End If

                ' Although it concerns CHO and not CLI, this key sits in the CLI block and is
                ' skipped when CLI is replaced.
                Sql_Is = "IF OBJECT_ID('FK_HDHO_CHO','F') IS NULL ALTER TABLE HDHO WITH NOCHECK ADD CONSTRAINT FK_HDHO_CHO FOREIGN KEY (NUMHDHO) REFERENCES CHO (NUMCHO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                Sql_Is = "IF OBJECT_ID('FK_CLI_DIE','F') IS NOT NULL ALTER TABLE CLI DROP CONSTRAINT FK_CLI_DIE "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The client-to-agent key checks only CLI replacement; AGE replacement is not
                ' tested here.
                Sql_Is = "IF OBJECT_ID('FK_CLI_AGE','F') IS NULL ALTER TABLE CLI WITH NOCHECK ADD CONSTRAINT FK_CLI_AGE FOREIGN KEY (AGECLI) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' CLI is not replaced inside this block, so this reduces to adding the key only
                ' when FPA is not replaced.
                If Not (Se_Sustituye_Tabla("FPA") And Not Se_Sustituye_Tabla("CLI")) Then
                    ' FK_CLI_FPA links CLI to the payment methods.
                    Sql_Is = "IF OBJECT_ID('FK_CLI_FPA','F') IS NULL ALTER TABLE CLI WITH NOCHECK ADD CONSTRAINT FK_CLI_FPA FOREIGN KEY (FPACLI) REFERENCES FPA (CODFPA)" &
                        "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                End If

                ' The four client-side header tables CRC, CPC, CAC and CFC each get a
                ' single-column client key.
                Sql_Is = "IF OBJECT_ID('FK_CRC_CLI','F') IS NULL ALTER TABLE CRC WITH NOCHECK ADD CONSTRAINT FK_CRC_CLI FOREIGN KEY (CLICRC) REFERENCES CLI (CODCLI)" &
                       "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Same client key for CPC.
                Sql_Is = "IF OBJECT_ID('FK_CPC_CLI','F') IS NULL ALTER TABLE CPC WITH NOCHECK ADD CONSTRAINT FK_CPC_CLI FOREIGN KEY (CLICPC) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same client key for CAC.
                Sql_Is = "IF OBJECT_ID('FK_CAC_CLI','F') IS NULL ALTER TABLE CAC WITH NOCHECK ADD CONSTRAINT FK_CAC_CLI FOREIGN KEY (CLICAC) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same client key for CFC.
                Sql_Is = "IF OBJECT_ID('FK_CFC_CLI','F') IS NULL ALTER TABLE CFC WITH NOCHECK ADD CONSTRAINT FK_CFC_CLI FOREIGN KEY (CLICFC) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' The client and address pair must exist together in DIE. A valid address of
                ' another client does not satisfy it.
                Sql_Is = "IF OBJECT_ID('FK_CRC_DIE','F') IS NULL ALTER TABLE CRC WITH NOCHECK ADD CONSTRAINT FK_CRC_DIE FOREIGN KEY (CLICRC,DIECRC) REFERENCES DIE (CLIDIE,CODDIE)" &
                   "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The composite address key is repeated for CPC, CAC and CFC. A NULL DIECPC leaves
                ' the key unchecked for that row.
                Sql_Is = "IF OBJECT_ID('FK_CPC_DIE','F') IS NULL ALTER TABLE CPC WITH NOCHECK ADD CONSTRAINT FK_CPC_DIE FOREIGN KEY (CLICPC,DIECPC) REFERENCES DIE (CLIDIE,CODDIE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same address key for CAC.
                Sql_Is = "IF OBJECT_ID('FK_CAC_DIE','F') IS NULL ALTER TABLE CAC WITH NOCHECK ADD CONSTRAINT FK_CAC_DIE FOREIGN KEY (CLICAC,DIECAC) REFERENCES DIE (CLIDIE,CODDIE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same address key for CFC.
                Sql_Is = "IF OBJECT_ID('FK_CFC_DIE','F') IS NULL ALTER TABLE CFC WITH NOCHECK ADD CONSTRAINT FK_CFC_DIE FOREIGN KEY (CLICFC,DIECFC) REFERENCES DIE (CLIDIE,CODDIE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' CPAR headers must name an existing client; their lines are tied to them by
                ' FK_DPAR_CPAR below.
                Sql_Is = "IF OBJECT_ID('FK_CPAR_CLI','F') IS NULL ALTER TABLE CPAR WITH NOCHECK ADD CONSTRAINT FK_CPAR_CLI FOREIGN KEY (CLICPAR) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            End If

            ' Runs after the block above that adds the DIE keys. For these companies they are
            ' removed again in the same run and never persist.
            If Empresa("ETYGRAF") Or Empresa("FLEXO") Then
                ' The drop uses IS NOT NULL, so it also removes a key left from a run where CLI
                ' was replaced.
                Sql_Is = "IF OBJECT_ID('FK_CRC_DIE','F') IS NOT NULL ALTER TABLE CRC DROP CONSTRAINT FK_CRC_DIE "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                Sql_Is = "IF OBJECT_ID('FK_CPC_DIE','F') IS NOT NULL ALTER TABLE CPC DROP CONSTRAINT FK_CPC_DIE "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                Sql_Is = "IF OBJECT_ID('FK_CAC_DIE','F') IS NOT NULL ALTER TABLE CAC DROP CONSTRAINT FK_CAC_DIE "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                Sql_Is = "IF OBJECT_ID('FK_CFC_DIE','F') IS NOT NULL ALTER TABLE CFC DROP CONSTRAINT FK_CFC_DIE "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' The payment-method keys of the four client-side headers are added when FPA is kept,
            ' whatever happened with CLI.
            If Not Se_Sustituye_Tabla("FPA") Then

                ' Same single-column pattern on FPACRC.
                Sql_Is = "IF OBJECT_ID('FK_CRC_FPA','F') IS NULL ALTER TABLE CRC WITH NOCHECK ADD CONSTRAINT FK_CRC_FPA FOREIGN KEY (FPACRC) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Same payment-method key for CPC.
                Sql_Is = "IF OBJECT_ID('FK_CPC_FPA','F') IS NULL ALTER TABLE CPC WITH NOCHECK ADD CONSTRAINT FK_CPC_FPA FOREIGN KEY (FPACPC) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Same payment-method key for CAC.
                Sql_Is = "IF OBJECT_ID('FK_CAC_FPA','F') IS NULL ALTER TABLE CAC WITH NOCHECK ADD CONSTRAINT FK_CAC_FPA FOREIGN KEY (FPACAC) REFERENCES FPA (CODFPA)" &
                        "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same payment-method key for CFC.
                Sql_Is = "IF OBJECT_ID('FK_CFC_FPA','F') IS NULL ALTER TABLE CFC WITH NOCHECK ADD CONSTRAINT FK_CFC_FPA FOREIGN KEY (FPACFC) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            End If

            ' The agent keys of the client-side headers depend only on AGE being kept.
            If Not Se_Sustituye_Tabla("AGE") Then

                ' Same single-column pattern on AGECRC.
                Sql_Is = "IF OBJECT_ID('FK_CRC_AGE','F') IS NULL ALTER TABLE CRC WITH NOCHECK ADD CONSTRAINT FK_CRC_AGE FOREIGN KEY (AGECRC) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same agent key for CPC.
                Sql_Is = "IF OBJECT_ID('FK_CPC_AGE','F') IS NULL ALTER TABLE CPC WITH NOCHECK ADD CONSTRAINT FK_CPC_AGE FOREIGN KEY (AGECPC) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same agent key for CAC.
                Sql_Is = "IF OBJECT_ID('FK_CAC_AGE','F') IS NULL ALTER TABLE CAC WITH NOCHECK ADD CONSTRAINT FK_CAC_AGE FOREIGN KEY (AGECAC) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same agent key for CFC.
                Sql_Is = "IF OBJECT_ID('FK_CFC_AGE','F') IS NULL ALTER TABLE CFC WITH NOCHECK ADD CONSTRAINT FK_CFC_AGE FOREIGN KEY (AGECFC) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            End If

            ' The DDCTC model key has no replacement test.
            Sql_Is = "IF OBJECT_ID('FK_DDCTC_MODE','F') IS NULL ALTER TABLE DDCTC WITH NOCHECK ADD CONSTRAINT FK_DDCTC_MODE FOREIGN KEY (MODDDCTC) REFERENCES MODE (CODMODE)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Detail lines are tied to their header by number, series, document and type together.
            Sql_Is = "IF OBJECT_ID('FK_DDCTC_CDCTC','F') IS NULL ALTER TABLE DDCTC WITH NOCHECK ADD CONSTRAINT FK_DDCTC_CDCTC FOREIGN KEY (NUMDDCTC,SERDDCTC,DOCDDCTC,TIPDDCTC) REFERENCES CDCTC (NUMCDCTC,SERCDCTC,DOCCDCTC,TIPCDCTC)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' The CDCTC keys each test their own target table, unlike the client-side headers,
            ' which sit inside one CLI block.
            If Not Se_Sustituye_Tabla("CLI") Then
                Sql_Is = "IF OBJECT_ID('FK_CDCTC_CLI','F') IS NULL ALTER TABLE CDCTC WITH NOCHECK ADD CONSTRAINT FK_CDCTC_CLI FOREIGN KEY (CLICDCTC) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If
            ' The address key of CDCTC depends on DIE, not on CLI.
            If Not Se_Sustituye_Tabla("DIE") Then
                Sql_Is = "IF OBJECT_ID('FK_CDCTC_DIE','F') IS NULL ALTER TABLE CDCTC WITH NOCHECK ADD CONSTRAINT FK_CDCTC_DIE FOREIGN KEY (CLICDCTC,DIECDCTC) REFERENCES DIE (CLIDIE,CODDIE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If
            ' The payment-method key of CDCTC.
            If Not Se_Sustituye_Tabla("FPA") Then
                Sql_Is = "IF OBJECT_ID('FK_CDCTC_FPA','F') IS NULL ALTER TABLE CDCTC WITH NOCHECK ADD CONSTRAINT FK_CDCTC_FPA FOREIGN KEY (FPACDCTC) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If
            ' The agent key of CDCTC.
            If Not Se_Sustituye_Tabla("AGE") Then
                Sql_Is = "IF OBJECT_ID('FK_CDCTC_AGE','F') IS NULL ALTER TABLE CDCTC WITH NOCHECK ADD CONSTRAINT FK_CDCTC_AGE FOREIGN KEY (AGECDCTC) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            Sql_Is = "IF OBJECT_ID('FK_DDCTC_MODE','F') IS NULL ALTER TABLE DDCTC WITH NOCHECK ADD CONSTRAINT FK_DDCTC_MODE FOREIGN KEY (MODDDCTC) REFERENCES MODE (CODMODE) " &
                "      ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Supplier-side detail lines are tied to their header by the same four columns as
            ' DDCTC.
            Sql_Is = "IF OBJECT_ID('FK_DDPTC_CDPTC','F') IS NULL ALTER TABLE DDPTC WITH NOCHECK ADD CONSTRAINT FK_DDPTC_CDPTC FOREIGN KEY (NUMDDPTC,SERDDPTC,DOCDDPTC,TIPDDPTC) REFERENCES CDPTC (NUMCDPTC,SERCDPTC,DOCCDPTC,TIPCDPTC)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Here PRO replacement is tested through Haz_Susti_Tablas, unlike the single-call
            ' tests used for CLI, FPA and AGE.
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRO") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                Sql_Is = "IF OBJECT_ID('FK_CDPTC_PRO','F') IS NULL ALTER TABLE CDPTC WITH NOCHECK ADD CONSTRAINT FK_CDPTC_PRO FOREIGN KEY (PROCDPTC) REFERENCES PRO (CODPRO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("DIP") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' The supplier and address pair must exist together in DIP.
                Sql_Is = "IF OBJECT_ID('FK_CDPTC_DIP','F') IS NULL ALTER TABLE CDPTC WITH NOCHECK ADD CONSTRAINT FK_CDPTC_DIP FOREIGN KEY (PROCDPTC,DIECDPTC) REFERENCES DIP (PRODIP,CODDIP)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' The payment-method key of CDPTC.
            If Not Se_Sustituye_Tabla("FPA") Then
                Sql_Is = "IF OBJECT_ID('FK_CDPTC_FPA','F') IS NULL ALTER TABLE CDPTC WITH NOCHECK ADD CONSTRAINT FK_CDPTC_FPA FOREIGN KEY (FPACDPTC) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' The agent key of CDPTC.
            If Not Se_Sustituye_Tabla("AGE") Then
                Sql_Is = "IF OBJECT_ID('FK_CDPTC_AGE','F') IS NULL ALTER TABLE CDPTC WITH NOCHECK ADD CONSTRAINT FK_CDPTC_AGE FOREIGN KEY (AGECDPTC) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ART") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' Each client-side line table gets an item key; DPCPREP is covered here too.
                Sql_Is = "IF OBJECT_ID('FK_DRC_ART','F') IS NULL ALTER TABLE DRC WITH NOCHECK ADD CONSTRAINT FK_DRC_ART FOREIGN KEY (CODDRC) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same item key for DPC.
                Sql_Is = "IF OBJECT_ID('FK_DPC_ART','F') IS NULL ALTER TABLE DPC WITH NOCHECK ADD CONSTRAINT FK_DPC_ART FOREIGN KEY (CODDPC) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same item key for DAC.
                Sql_Is = "IF OBJECT_ID('FK_DAC_ART','F') IS NULL ALTER TABLE DAC WITH NOCHECK ADD CONSTRAINT FK_DAC_ART FOREIGN KEY (CODDAC) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same item key for DFC.
                Sql_Is = "IF OBJECT_ID('FK_DFC_ART','F') IS NULL ALTER TABLE DFC WITH NOCHECK ADD CONSTRAINT FK_DFC_ART FOREIGN KEY (CODDFC) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' DPCPREP names its item column ARTDPCPREP rather than the COD pattern.
                Sql_Is = "IF OBJECT_ID('FK_DPCPREP_ART','F') IS NULL ALTER TABLE DPCPREP WITH NOCHECK ADD CONSTRAINT FK_DPCPREP_ART FOREIGN KEY (ARTDPCPREP) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ARA") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' FK_ARA_ALM ties the warehouse of each item-warehouse-lot row to ALM.
                Sql_Is = "IF OBJECT_ID('FK_ARA_ALM','F') IS NULL ALTER TABLE ARA WITH NOCHECK ADD CONSTRAINT FK_ARA_ALM FOREIGN KEY (ALMARA) REFERENCES ALM (CODALM)  " &
                    "      ON DELETE NO ACTION ON UPDATE NO ACTION  "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Lines must reference an existing item, warehouse and lot combination. If any of
                ' the three columns is NULL, the key is not checked for that row.
                Sql_Is = "IF OBJECT_ID('FK_DRC_ARA','F') IS NULL ALTER TABLE DRC WITH NOCHECK ADD CONSTRAINT FK_DRC_ARA FOREIGN KEY (CODDRC,ALMDRC,LOTDRC) REFERENCES ARA (ARTARA,ALMARA,LOTARA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same lot key for DPC.
                Sql_Is = "IF OBJECT_ID('FK_DPC_ARA','F') IS NULL ALTER TABLE DPC WITH NOCHECK ADD CONSTRAINT FK_DPC_ARA FOREIGN KEY (CODDPC,ALMDPC,LOTDPC) REFERENCES ARA (ARTARA,ALMARA,LOTARA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same lot key for DAC.
                Sql_Is = "IF OBJECT_ID('FK_DAC_ARA','F') IS NULL ALTER TABLE DAC WITH NOCHECK ADD CONSTRAINT FK_DAC_ARA FOREIGN KEY (CODDAC,ALMDAC,LOTDAC) REFERENCES ARA (ARTARA,ALMARA,LOTARA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' FK_DFC_ARA is added here and, for the three companies tested just below, removed
                ' again a few statements later.
                Sql_Is = "IF OBJECT_ID('FK_DFC_ARA','F') IS NULL ALTER TABLE DFC WITH NOCHECK ADD CONSTRAINT FK_DFC_ARA FOREIGN KEY (CODDFC,ALMDFC,LOTDFC) REFERENCES ARA (ARTARA,ALMARA,LOTARA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Stock-movement lines keep no key to ARA for origin or destination. Both are
                ' removed whenever ARA is not replaced.
                Sql_Is = "IF OBJECT_ID('FK_DMO_ARA_AOR','F') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT FK_DMO_ARA_AOR "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                Sql_Is = "IF OBJECT_ID('FK_DMO_ARA_ADE','F') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT FK_DMO_ARA_ADE "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' This drop repeats, inside the ARA block, the one that also runs after the block
                ' for the same companies.
                If Empresa("FRGARCIA") Or Empresa("FRGARCIW") Or Empresa("FEGRAN") Then
                    Sql_Is = "IF OBJECT_ID('FK_DFC_ARA','F') IS NOT NULL ALTER TABLE DFC DROP CONSTRAINT FK_DFC_ARA "
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                End If
                ' For this company the DORTM lot key is dropped instead of added. It is removed on
                ' the run where the company matches, even if an earlier run created it.
                If Empresa("LOYBER") Then
                    Sql_Is = "IF OBJECT_ID('FK_DORTM_ARA','F') IS NOT NULL ALTER TABLE DORTM DROP CONSTRAINT FK_DORTM_ARA "
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                Else
                    ' DORTM lines are tied to the lot table by the same three columns as the line
                    ' tables.
                    Sql_Is = "IF OBJECT_ID('FK_DORTM_ARA','F') IS NULL ALTER TABLE DORTM WITH NOCHECK ADD CONSTRAINT FK_DORTM_ARA FOREIGN KEY (ARTDORTM,ALMDORTM,LOTDORTM) REFERENCES ARA (ARTARA,ALMARA,LOTARA)" &
                        "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                End If
            End If

            ' This drop must stay after the block above that adds these keys. With OBLCLIARA "N"
            ' they end up absent even when ARA is not replaced.
            If Par("OBLCLIARA") = "N" Then
                ' The four lot keys are added in the ARA block and removed here in the same run,
                ' so with OBLCLIARA "N" they end up absent.
                Sql_Is = "IF OBJECT_ID('FK_DRC_ARA','F') IS NOT NULL ALTER TABLE DRC DROP CONSTRAINT FK_DRC_ARA "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same drop for DPC.
                Sql_Is = "IF OBJECT_ID('FK_DPC_ARA','F') IS NOT NULL ALTER TABLE DPC DROP CONSTRAINT FK_DPC_ARA "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same drop for DAC.
                Sql_Is = "IF OBJECT_ID('FK_DAC_ARA','F') IS NOT NULL ALTER TABLE DAC DROP CONSTRAINT FK_DAC_ARA "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same drop for DFC.
                Sql_Is = "IF OBJECT_ID('FK_DFC_ARA','F') IS NOT NULL ALTER TABLE DFC DROP CONSTRAINT FK_DFC_ARA "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            Else
                ' When the lot keys stay in force, fruit-and-vegetable mode adds plain indexes on
                ' the (code, warehouse, lot) columns of both line families. The NOT EXISTS test
                ' looks only at the index name, so an index already under that name is kept
                ' whatever its columns.
                If Glo_FrutasVerduras Then
                    ' SYSINDEXES is searched by name only, across all tables.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DRC_CODALMLOT') CREATE INDEX [I_DRC_CODALMLOT] " &
                            "ON [DRC]([CODDRC],[ALMDRC],[LOTDRC])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                    ' Same index for DPC.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DPC_CODALMLOT') CREATE INDEX [I_DPC_CODALMLOT] " &
                              "ON [DPC]([CODDPC],[ALMDPC],[LOTDPC])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                    ' Same index for DAC.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DAC_CODALMLOT') CREATE INDEX [I_DAC_CODALMLOT] " &
                                "ON [DAC]([CODDAC],[ALMDAC],[LOTDAC])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                    ' Same index for DFC.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DFC_CODALMLOT') CREATE INDEX [I_DFC_CODALMLOT] " &
                                "ON [DFC]([CODDFC],[ALMDFC],[LOTDFC])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                    ' The supplier-side tables get the same index, though their lot keys are
                    ' dropped below.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DRP_CODALMLOT') CREATE INDEX [I_DRP_CODALMLOT] " &
                                "ON [DRP]([CODDRP],[ALMDRP],[LOTDRP])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                    ' Same index for DPP.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DPP_CODALMLOT') CREATE INDEX [I_DPP_CODALMLOT] " &
                                "ON [DPP]([CODDPP],[ALMDPP],[LOTDPP])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                    ' Same index for DAP.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DAP_CODALMLOT') CREATE INDEX [I_DAP_CODALMLOT] " &
                                "ON [DAP]([CODDAP],[ALMDAP],[LOTDAP])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                    ' Same index for DFP.
                    Sql_Is = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DFP_CODALMLOT') CREATE INDEX [I_DFP_CODALMLOT] " &
                                "ON [DFP]([CODDFP],[ALMDFP],[LOTDFP])"
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                End If
            End If

            ' This sits outside the ARA replacement check. These companies lose FK_DFC_ARA even
            ' when ARA is replaced and the block above is skipped.
            If Empresa("FRGARCIA") Or Empresa("FRGARCIW") Or Empresa("FEGRAN") Then
                ' The drop finds the key only when some earlier run added it, since the ARA block
                ' may have been skipped.
                Sql_Is = "IF OBJECT_ID('FK_DFC_ARA','F') IS NOT NULL ALTER TABLE DFC DROP CONSTRAINT FK_DFC_ARA "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' The column order pairs line number, type and document with the header's NUM, TIP and
            ' DOC. Reordering either list breaks the match.
            Sql_Is = "IF OBJECT_ID('FK_DRC_CRC','F') IS NULL ALTER TABLE DRC WITH NOCHECK ADD CONSTRAINT FK_DRC_CRC FOREIGN KEY (CDCDRC,TIPDRC,DOCDRC) REFERENCES CRC (NUMCRC,TIPCRC,DOCCRC)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DPC lines are tied to CPC by number, type and document, in that order.
            Sql_Is = "IF OBJECT_ID('FK_DPC_CPC','F') IS NULL ALTER TABLE DPC WITH NOCHECK ADD CONSTRAINT FK_DPC_CPC FOREIGN KEY (CDCDPC,TIPDPC,DOCDPC) REFERENCES CPC (NUMCPC,TIPCPC,DOCCPC)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DAC lines are tied to CAC by the same three columns.
            Sql_Is = "IF OBJECT_ID('FK_DAC_CAC','F') IS NULL ALTER TABLE DAC WITH NOCHECK ADD CONSTRAINT FK_DAC_CAC FOREIGN KEY (CDCDAC,TIPDAC,DOCDAC) REFERENCES CAC (NUMCAC,TIPCAC,DOCCAC)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DFC lines are tied to CFC by the same three columns.
            Sql_Is = "IF OBJECT_ID('FK_DFC_CFC','F') IS NULL ALTER TABLE DFC WITH NOCHECK ADD CONSTRAINT FK_DFC_CFC FOREIGN KEY (CDCDFC,TIPDFC,DOCDFC) REFERENCES CFC (NUMCFC,TIPCFC,DOCCFC)" &
               "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Here the column order is document, type, number, unlike the client-side line keys.
            Sql_Is = "IF OBJECT_ID('FK_WDPE_WCPE','F') IS NULL ALTER TABLE WDPE WITH NOCHECK ADD CONSTRAINT FK_WDPE_WCPE FOREIGN KEY (DOCWDPE,TIPWDPE,NUMWDPE) REFERENCES WCPE (DOCWCPE,TIPWCPE,NUMWCPE)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DMO lines are tied to CMO headers by number, type and document.
            Sql_Is = "IF OBJECT_ID('FK_DMO_CMO','F') IS NULL ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT FK_DMO_CMO FOREIGN KEY (NUMDMO,TIPDMO,DOCDMO) REFERENCES CMO (NUMCMO,TIPCMO,DOCCMO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DPAR lines reference their CPAR header by number alone.
            Sql_Is = "IF OBJECT_ID('FK_DPAR_CPAR','F') IS NULL ALTER TABLE DPAR WITH NOCHECK ADD CONSTRAINT FK_DPAR_CPAR FOREIGN KEY (NUMDPAR) REFERENCES CPAR (NUMCPAR)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


            ' DHO lines are tied to CHO.
            Sql_Is = "IF OBJECT_ID('FK_DHO_CHO','F') IS NULL ALTER TABLE DHO WITH NOCHECK ADD CONSTRAINT FK_DHO_CHO FOREIGN KEY (CHODHO) REFERENCES CHO (NUMCHO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' The DES–CES key is added for one company only and is never dropped here.
            If Empresa("DIGARMA") Then
                Sql_Is = "IF OBJECT_ID('FK_DES_CES','F') IS NULL ALTER TABLE DES WITH NOCHECK ADD CONSTRAINT FK_DES_CES FOREIGN KEY (ARTDES,CLIDES,TIPDES) REFERENCES CES (ARTCES,CLICES,TIPCES)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' FK_DGEX_GEX has no condition.
            Sql_Is = "IF OBJECT_ID('FK_DGEX_GEX','F') IS NULL ALTER TABLE DGEX WITH NOCHECK ADD CONSTRAINT FK_DGEX_GEX FOREIGN KEY (CODDGEX) REFERENCES GEX (CODGEX)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRO") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' FK_PRO_DIP is removed on every run that reaches this block and is not re-added
                ' here.
                Sql_Is = "IF OBJECT_ID('FK_PRO_DIP','F') IS NOT NULL ALTER TABLE PRO DROP CONSTRAINT FK_PRO_DIP "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' PRO rows must name an existing agent; AGE replacement is not tested here.
                Sql_Is = "IF OBJECT_ID('FK_PRO_AGE','F') IS NULL ALTER TABLE PRO WITH NOCHECK ADD CONSTRAINT FK_PRO_AGE FOREIGN KEY (AGEPRO) REFERENCES AGE (CODAGE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Inside this block PRO is not replaced (when the gate applies), so this reduces
                ' to adding the key when FPA is kept.
                If Not (Se_Sustituye_Tabla("FPA") And Not Se_Sustituye_Tabla("PRO")) Then
                    Sql_Is = "IF OBJECT_ID('FK_PRO_FPA','F') IS NULL ALTER TABLE PRO WITH NOCHECK ADD CONSTRAINT FK_PRO_FPA FOREIGN KEY (FPAPRO) REFERENCES FPA (CODFPA)" &
                        "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                End If

                ' The four supplier-side headers get a supplier key.
                Sql_Is = "IF OBJECT_ID('FK_CRP_PRO','F') IS NULL ALTER TABLE CRP WITH NOCHECK ADD CONSTRAINT FK_CRP_PRO FOREIGN KEY (PROCRP) REFERENCES PRO (CODPRO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same supplier key for CPP.
                Sql_Is = "IF OBJECT_ID('FK_CPP_PRO','F') IS NULL ALTER TABLE CPP WITH NOCHECK ADD CONSTRAINT FK_CPP_PRO FOREIGN KEY (PROCPP) REFERENCES PRO (CODPRO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same supplier key for CAP.
                Sql_Is = "IF OBJECT_ID('FK_CAP_PRO','F') IS NULL ALTER TABLE CAP WITH NOCHECK ADD CONSTRAINT FK_CAP_PRO FOREIGN KEY (PROCAP) REFERENCES PRO (CODPRO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Same supplier key for CFP.
                Sql_Is = "IF OBJECT_ID('FK_CFP_PRO','F') IS NULL ALTER TABLE CFP WITH NOCHECK ADD CONSTRAINT FK_CFP_PRO FOREIGN KEY (PROCFP) REFERENCES PRO (CODPRO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


            End If
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("DIP") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' Supplier address keys follow the DIP test, like FK_CDPTC_DIP.
                Sql_Is = "IF OBJECT_ID('FK_CRP_DIP','F') IS NULL ALTER TABLE CRP WITH NOCHECK ADD CONSTRAINT FK_CRP_DIP FOREIGN KEY (PROCRP,DIECRP) REFERENCES DIP (PRODIP,CODDIP)" &
                        "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same address key for CPP.
                Sql_Is = "IF OBJECT_ID('FK_CPP_DIP','F') IS NULL ALTER TABLE CPP WITH NOCHECK ADD CONSTRAINT FK_CPP_DIP FOREIGN KEY (PROCPP,DIECPP) REFERENCES DIP (PRODIP,CODDIP)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Same address key for CAP.
                Sql_Is = "IF OBJECT_ID('FK_CAP_DIP','F') IS NULL ALTER TABLE CAP WITH NOCHECK ADD CONSTRAINT FK_CAP_DIP FOREIGN KEY (PROCAP,DIECAP) REFERENCES DIP (PRODIP,CODDIP)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same address key for CFP.
                Sql_Is = "IF OBJECT_ID('FK_CFP_DIP','F') IS NULL ALTER TABLE CFP WITH NOCHECK ADD CONSTRAINT FK_CFP_DIP FOREIGN KEY (PROCFP,DIECFP) REFERENCES DIP (PRODIP,CODDIP)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            End If
            If Not Se_Sustituye_Tabla("FPA") Then
                ' The supplier-side headers get their payment-method keys when FPA is kept.
                Sql_Is = "IF OBJECT_ID('FK_CRP_FPA','F') IS NULL ALTER TABLE CRP WITH NOCHECK ADD CONSTRAINT FK_CRP_FPA FOREIGN KEY (FPACRP) REFERENCES FPA (CODFPA)" &
                        "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same payment-method key for CPP.
                Sql_Is = "IF OBJECT_ID('FK_CPP_FPA','F') IS NULL ALTER TABLE CPP WITH NOCHECK ADD CONSTRAINT FK_CPP_FPA FOREIGN KEY (FPACPP) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same payment-method key for CAP.
                Sql_Is = "IF OBJECT_ID('FK_CAP_FPA','F') IS NULL ALTER TABLE CAP WITH NOCHECK ADD CONSTRAINT FK_CAP_FPA FOREIGN KEY (FPACAP) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Same payment-method key for CFP.
                Sql_Is = "IF OBJECT_ID('FK_CFP_FPA','F') IS NULL ALTER TABLE CFP WITH NOCHECK ADD CONSTRAINT FK_CFP_FPA FOREIGN KEY (FPACFP) REFERENCES FPA (CODFPA)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            End If
            HaztTabla = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ART") Then
                    HaztTabla = False
                End If
            End If
            If HaztTabla Then
                ' The supplier-side lines get item keys under the same ART test as the client-side
                ' lines.
                Sql_Is = "IF OBJECT_ID('FK_DRP_ART','F') IS NULL ALTER TABLE DRP WITH NOCHECK ADD CONSTRAINT FK_DRP_ART FOREIGN KEY (CODDRP) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same item key for DPP.
                Sql_Is = "IF OBJECT_ID('FK_DPP_ART','F') IS NULL ALTER TABLE DPP WITH NOCHECK ADD CONSTRAINT FK_DPP_ART FOREIGN KEY (CODDPP) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same item key for DAP.
                Sql_Is = "IF OBJECT_ID('FK_DAP_ART','F') IS NULL ALTER TABLE DAP WITH NOCHECK ADD CONSTRAINT FK_DAP_ART FOREIGN KEY (CODDAP) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' Same item key for DFP.
                Sql_Is = "IF OBJECT_ID('FK_DFP_ART','F') IS NULL ALTER TABLE DFP WITH NOCHECK ADD CONSTRAINT FK_DFP_ART FOREIGN KEY (CODDFP) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' FK_CES_ART ties ARTCES to ART.
                Sql_Is = "IF OBJECT_ID('FK_CES_ART','F') IS NULL ALTER TABLE CES WITH NOCHECK ADD CONSTRAINT FK_CES_ART FOREIGN KEY (ARTCES) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


                ' MATDES also references ART.
                Sql_Is = "IF OBJECT_ID('FK_DES_MAT','F') IS NULL ALTER TABLE DES WITH NOCHECK ADD CONSTRAINT FK_DES_MAT FOREIGN KEY (MATDES) REFERENCES ART (CODART)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            End If

            ' Procurement lines are never tied to ARA. These four keys are dropped on every run.
            Sql_Is = "IF OBJECT_ID('FK_DRP_ARA','F') IS NOT NULL ALTER TABLE DRP DROP CONSTRAINT FK_DRP_ARA "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same drop for DPP.
            Sql_Is = "IF OBJECT_ID('FK_DPP_ARA','F') IS NOT NULL ALTER TABLE DPP DROP CONSTRAINT FK_DPP_ARA "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


            ' Same drop for DAP.
            Sql_Is = "IF OBJECT_ID('FK_DAP_ARA','F') IS NOT NULL ALTER TABLE DAP DROP CONSTRAINT FK_DAP_ARA "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same drop for DFP.
            Sql_Is = "IF OBJECT_ID('FK_DFP_ARA','F') IS NOT NULL ALTER TABLE DFP DROP CONSTRAINT FK_DFP_ARA "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


            ' Supplier lines are tied to their headers by number, type and document, like the
            ' client-side lines.
            Sql_Is = "IF OBJECT_ID('FK_DRP_CRP','F') IS NULL ALTER TABLE DRP WITH NOCHECK ADD CONSTRAINT FK_DRP_CRP FOREIGN KEY (CDPDRP,TIPDRP,DOCDRP) REFERENCES CRP (NUMCRP,TIPCRP,DOCCRP)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same header key for DPP and CPP.
            Sql_Is = "IF OBJECT_ID('FK_DPP_CPP','F') IS NULL ALTER TABLE DPP WITH NOCHECK ADD CONSTRAINT FK_DPP_CPP FOREIGN KEY (CDPDPP,TIPDPP,DOCDPP) REFERENCES CPP (NUMCPP,TIPCPP,DOCCPP)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same header key for DAP and CAP.
            Sql_Is = "IF OBJECT_ID('FK_DAP_CAP','F') IS NULL ALTER TABLE DAP WITH NOCHECK ADD CONSTRAINT FK_DAP_CAP FOREIGN KEY (CDPDAP,TIPDAP,DOCDAP) REFERENCES CAP (NUMCAP,TIPCAP,DOCCAP)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same header key for DFP and CFP.
            Sql_Is = "IF OBJECT_ID('FK_DFP_CFP','F') IS NULL ALTER TABLE DFP WITH NOCHECK ADD CONSTRAINT FK_DFP_CFP FOREIGN KEY (CDPDFP,TIPDFP,DOCDFP) REFERENCES CFP (NUMCFP,TIPCFP,DOCCFP)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Eight passes, one for each client-side and supplier-side line table.
            For I = 1 To 8
                Select Case I
                    Case 1 : Sql_Is = "DRC"
                    Case 2 : Sql_Is = "DPC"
                    Case 3 : Sql_Is = "DAC"
                    Case 4 : Sql_Is = "DFC"
                    Case 5 : Sql_Is = "DRP"
                    Case 6 : Sql_Is = "DPP"
                    Case 7 : Sql_Is = "DAP"
                    Case 8 : Sql_Is = "DFP"
                End Select
                ' Both keys are dropped for every table before OBLDCODOCU is read. Switching the
                ' setting off removes them; switching it on re-adds them from scratch.
                Sql_Es = "IF OBJECT_ID('FK_" & Sql_Is & "_DCO','F') IS NOT NULL ALTER TABLE " & Sql_Is & " DROP CONSTRAINT FK_" & Sql_Is & "_DCO  "
                Sql_No = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)

                Sql_Es = "IF OBJECT_ID('FK_" & Sql_Is & "_CCO','F') IS NOT NULL ALTER TABLE " & Sql_Is & " DROP CONSTRAINT FK_" & Sql_Is & "_CCO  "
                Sql_No = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)

                ' OBLDCODOCU is read on each pass, so the eight tables share one verdict.
                If Par("OBLDCODOCU") = "S" Then

                    ' Example: I = 5 gives FK_DRP_DCO on (CCODRP, FASDRP) against DCO (CCODCO,
                    ' FASDCO), and FK_DRP_CCO on CCODRP against CCO.
                    Sql_Es = "IF OBJECT_ID('FK_" & Sql_Is & "_DCO','F') IS NULL ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT FK_" & Sql_Is & "_DCO FOREIGN KEY (CCO" & Sql_Is & ",FAS" & Sql_Is & ") REFERENCES DCO (CCODCO,FASDCO) " &
                        "      ON DELETE NO ACTION ON UPDATE NO ACTION "
                    Sql_No = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)

                    ' The single-column CCO key on the same table.
                    Sql_Es = "IF OBJECT_ID('FK_" & Sql_Is & "_CCO','F') IS NULL ALTER TABLE " & Sql_Is & " WITH NOCHECK ADD CONSTRAINT FK_" & Sql_Is & "_CCO FOREIGN KEY (CCO" & Sql_Is & ") REFERENCES CCO (CODCCO) " &
                        "      ON DELETE NO ACTION ON UPDATE NO ACTION "
                    Sql_No = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Es, Sql_No, Mensajeerror, Hayerror)
                End If

            Next I


            ' The DF tables reference CFA by number, type and document.
            Sql_Is = "IF OBJECT_ID('FK_DF1_CFA','F') IS NULL ALTER TABLE DF1 WITH NOCHECK ADD CONSTRAINT FK_DF1_CFA FOREIGN KEY (CFADF1,TIPDF1,DOCDF1) REFERENCES CFA (NUMCFA,TIPCFA,DOCCFA)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same header key for DF2.
            Sql_Is = "IF OBJECT_ID('FK_DF2_CFA','F') IS NULL ALTER TABLE DF2 WITH NOCHECK ADD CONSTRAINT FK_DF2_CFA FOREIGN KEY (CFADF2,TIPDF2,DOCDF2) REFERENCES CFA (NUMCFA,TIPCFA,DOCCFA)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


            ' Same header key for DF3.
            Sql_Is = "IF OBJECT_ID('FK_DF3_CFA','F') IS NULL ALTER TABLE DF3 WITH NOCHECK ADD CONSTRAINT FK_DF3_CFA FOREIGN KEY (CFADF3,TIPDF3,DOCDF3) REFERENCES CFA (NUMCFA,TIPCFA,DOCCFA)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)


            ' Same header key for DF5.
            Sql_Is = "IF OBJECT_ID('FK_DF5_CFA','F') IS NULL ALTER TABLE DF5 WITH NOCHECK ADD CONSTRAINT FK_DF5_CFA FOREIGN KEY (CFADF5,TIPDF5,DOCDF5) REFERENCES CFA (NUMCFA,TIPCFA,DOCCFA)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same drop-then-conditional-add pattern as the loop above, for the hours, operations
            ' and stock-movement tables. The adds below only run when OBLDCODOCU is "S".
            Sql_Is = "IF OBJECT_ID('FK_DHO_DCO','F') IS NOT NULL ALTER TABLE DHO DROP CONSTRAINT FK_DHO_DCO    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('FK_HOPE_DCO','F') IS NOT NULL ALTER TABLE HOPE DROP CONSTRAINT FK_HOPE_DCO    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('FK_DMO_DCOORI','F') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT FK_DMO_DCOORI    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('FK_DMO_DCODES','F') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT FK_DMO_DCODES    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('FK_DHO_CCO','F') IS NOT NULL ALTER TABLE DHO DROP CONSTRAINT FK_DHO_CCO    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('FK_HOPE_CCO','F') IS NOT NULL ALTER TABLE HOPE DROP CONSTRAINT FK_HOPE_CCO    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('FK_DMO_CCOORI','F') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT FK_DMO_CCOORI    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Sql_Is = "IF OBJECT_ID('FK_DMO_CCODES','F') IS NOT NULL ALTER TABLE DMO DROP CONSTRAINT FK_DMO_CCODES    "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            ' DMO has two key pairs, origin (ORI) and destination (DES), each checked against DCO
            ' and CCO.
            If Par("OBLDCODOCU") = "S" Then
                ' Key on CCODHO and FASDHO against DCO.
                Sql_Is = "IF OBJECT_ID('FK_DHO_DCO','F') IS NULL ALTER TABLE DHO WITH NOCHECK ADD CONSTRAINT FK_DHO_DCO FOREIGN KEY (CCODHO,FASDHO) REFERENCES DCO (CCODCO,FASDCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same pair for HOPE.
                Sql_Is = "IF OBJECT_ID('FK_HOPE_DCO','F') IS NULL ALTER TABLE HOPE WITH NOCHECK ADD CONSTRAINT FK_HOPE_DCO FOREIGN KEY (CCOHOPE,FASHOPE) REFERENCES DCO (CCODCO,FASDCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The origin columns of DMO are checked against DCO.
                Sql_Is = "IF OBJECT_ID('FK_DMO_DCOORI','F') IS NULL ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT FK_DMO_DCOORI FOREIGN KEY (CCOORIDMO,FASORIDMO) REFERENCES DCO (CCODCO,FASDCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The destination columns of DMO are checked against DCO.
                Sql_Is = "IF OBJECT_ID('FK_DMO_DCODES','F') IS NULL ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT FK_DMO_DCODES FOREIGN KEY (CCODESDMO,FASDESDMO) REFERENCES DCO (CCODCO,FASDCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The single-column CCO key for DHO.
                Sql_Is = "IF OBJECT_ID('FK_DHO_CCO','F') IS NULL ALTER TABLE DHO WITH NOCHECK ADD CONSTRAINT FK_DHO_CCO FOREIGN KEY (CCODHO) REFERENCES CCO (CODCCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same single-column key for HOPE.
                Sql_Is = "IF OBJECT_ID('FK_HOPE_CCO','F') IS NULL ALTER TABLE HOPE WITH NOCHECK ADD CONSTRAINT FK_HOPE_CCO FOREIGN KEY (CCOHOPE) REFERENCES CCO (CODCCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The DMO origin against CCO.
                Sql_Is = "IF OBJECT_ID('FK_DMO_CCOORI','F') IS NULL ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT FK_DMO_CCOORI FOREIGN KEY (CCOORIDMO) REFERENCES CCO (CODCCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The DMO destination against CCO.
                Sql_Is = "IF OBJECT_ID('FK_DMO_CCODES','F') IS NULL ALTER TABLE DMO WITH NOCHECK ADD CONSTRAINT FK_DMO_CCODES FOREIGN KEY (CCODESDMO) REFERENCES CCO (CODCCO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' DCO itself is tied to CCO on every run, whatever OBLDCODOCU says.
            Sql_Is = "IF OBJECT_ID('FK_DCO_CCO','F') IS NULL ALTER TABLE DCO WITH NOCHECK ADD CONSTRAINT FK_DCO_CCO FOREIGN KEY (CCODCO) REFERENCES CCO (CODCCO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DCO phases reference FAS.
            Sql_Is = "IF OBJECT_ID('FK_DCO_FAS','F') IS NULL ALTER TABLE DCO WITH NOCHECK ADD CONSTRAINT FK_DCO_FAS FOREIGN KEY (FASDCO) REFERENCES FAS (CODFAS)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' MAECCO pairs reference DCO.
            Sql_Is = "IF OBJECT_ID('FK_MAECCO_DCO','F') IS NULL ALTER TABLE MAECCO WITH NOCHECK ADD CONSTRAINT FK_MAECCO_DCO FOREIGN KEY (CCOMAECCO,FASMAECCO) REFERENCES DCO (CCODCO,FASDCO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DASC pairs reference DCO.
            Sql_Is = "IF OBJECT_ID('FK_DASC_DCO','F') IS NULL ALTER TABLE DASC WITH NOCHECK ADD CONSTRAINT FK_DASC_DCO FOREIGN KEY (CCODASC,FASDASC) REFERENCES DCO (CCODCO,FASDCO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DCOR destinations reference DCO.
            Sql_Is = "IF OBJECT_ID('FK_DCOR_DCO','F') IS NULL ALTER TABLE DCOR WITH NOCHECK ADD CONSTRAINT FK_DCOR_DCO FOREIGN KEY (CCODESDCOR,FASDESDCOR) REFERENCES DCO (CCODCO,FASDCO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DVCCO pairs reference DCO.
            Sql_Is = "IF OBJECT_ID('FK_DVCCO_DCO','F') IS NULL ALTER TABLE DVCCO WITH NOCHECK ADD CONSTRAINT FK_DVCCO_DCO FOREIGN KEY (CCODVCCO,FASDVCCO) REFERENCES DCO (CCODCO,FASDCO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' DVCCO lines reference their CVCCO header by number.
            Sql_Is = "IF OBJECT_ID('FK_DVCCO_CVCCO','F') IS NULL ALTER TABLE DVCCO WITH NOCHECK ADD CONSTRAINT FK_DVCCO_CVCCO FOREIGN KEY (NUMDVCCO) REFERENCES CVCCO (NUMCVCCO)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            If Not Se_Sustituye_Tabla("MAE") Then
                ' MAECCO accounts reference MAE.
                Sql_Is = "IF OBJECT_ID('FK_MAECCO_MAE','F') IS NULL ALTER TABLE MAECCO WITH NOCHECK ADD CONSTRAINT FK_MAECCO_MAE FOREIGN KEY (CLVMAECCO) REFERENCES MAE (CLVMAE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' DAS lines are tied to their entry header.
            Sql_Is = "IF OBJECT_ID('FK_DAS_CAS','F') IS NULL ALTER TABLE DAS WITH NOCHECK ADD CONSTRAINT FK_DAS_CAS FOREIGN KEY (ASIDAS,TIPDAS) REFERENCES CAS (ASICAS,TIPCAS) " &
                "      ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same header key for DAST.
            Sql_Is = "IF OBJECT_ID('FK_DAST_CAS','F') IS NULL ALTER TABLE DAST WITH NOCHECK ADD CONSTRAINT FK_DAST_CAS FOREIGN KEY (ASIDAST,TIPDAST) REFERENCES CAS (ASICAS,TIPCAS) " &
                "      ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Same header key for DASC.
            Sql_Is = "IF OBJECT_ID('FK_DASC_CAS','F') IS NULL ALTER TABLE DASC WITH NOCHECK ADD CONSTRAINT FK_DASC_CAS FOREIGN KEY (ASIDASC,TIPDASC) REFERENCES CAS (ASICAS,TIPCAS) " &
                "      ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            If Not Se_Sustituye_Tabla("MAE") Then
                ' Accounts of DAST and DAS reference MAE.
                Sql_Is = "IF OBJECT_ID('FK_DAST_MAE','F') IS NULL ALTER TABLE DAST WITH NOCHECK ADD CONSTRAINT FK_DAST_MAE FOREIGN KEY (CUEDAST) REFERENCES MAE (CLVMAE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' Same account key for DAS.
                Sql_Is = "IF OBJECT_ID('FK_DAS_MAE','F') IS NULL ALTER TABLE DAS WITH NOCHECK ADD CONSTRAINT FK_DAS_MAE FOREIGN KEY (CUEDAS) REFERENCES MAE (CLVMAE) " &
                    "      ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If
            ' With PORTA "S" the CAR to MAE key is removed and COB lines are tied to their CAR
            ' header by four columns. Otherwise CAR is tied to MAE, unless MAE is replaced.
            If Par("PORTA") = "S" Then
                ' The drop removes a CAR–MAE key left from a run where PORTA was not "S".
                Sql_Is = "IF OBJECT_ID('FK_CAR_MAE','F') IS NOT NULL ALTER TABLE CAR DROP CONSTRAINT FK_CAR_MAE"
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

                ' The four COB columns pair with CDCCAR, NRCCAR, TIPCAR and DOCCAR in that order.
                Sql_Is = "IF OBJECT_ID('FK_COB_CAR','F') IS NULL ALTER TABLE COB WITH NOCHECK ADD CONSTRAINT FK_COB_CAR FOREIGN KEY (CDCCOB,NRCCOB,TIPCOB,DOCCOB) REFERENCES CAR (CDCCAR,NRCCAR,TIPCAR,DOCCAR)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            Else
                If Not Se_Sustituye_Tabla("MAE") Then
                    ' This add only runs when PORTA is not "S" and MAE is kept.
                    Sql_Is = "IF OBJECT_ID('FK_CAR_MAE','F') IS NULL ALTER TABLE CAR WITH NOCHECK ADD CONSTRAINT FK_CAR_MAE FOREIGN KEY (CUECAR) REFERENCES MAE (CLVMAE)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                    Sql = ""
                    Mensajeerror = False
                    Hayerror = True
                    Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                End If
            End If

            If Not Se_Sustituye_Tabla("CLI") Then
                ' CAR rows must name an existing client.
                Sql_Is = "IF OBJECT_ID('FK_CAR_CLI','F') IS NULL ALTER TABLE CAR WITH NOCHECK ADD CONSTRAINT FK_CAR_CLI FOREIGN KEY (CLICAR) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            If Not Se_Sustituye_Tabla("MAE") Then
                ' The account key of CPR, followed by three account keys of INM.
                Sql_Is = "IF OBJECT_ID('FK_CPR_MAE','F') IS NULL ALTER TABLE CPR WITH NOCHECK ADD CONSTRAINT FK_CPR_MAE FOREIGN KEY (CUECPR) REFERENCES MAE (CLVMAE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                ' INM has three account columns (CUEINM, GASINM, ACUINM), each with its own key.
                Sql_Is = "IF OBJECT_ID('FK_INM_1_MAE','F') IS NULL ALTER TABLE INM WITH NOCHECK ADD CONSTRAINT FK_INM_1_MAE FOREIGN KEY (CUEINM) REFERENCES MAE (CLVMAE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                ' Second account key of INM, on GASINM.
                Sql_Is = "IF OBJECT_ID('FK_INM_2_MAE','F') IS NULL ALTER TABLE INM WITH NOCHECK ADD CONSTRAINT FK_INM_2_MAE FOREIGN KEY (GASINM) REFERENCES MAE (CLVMAE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
                ' Third account key of INM, on ACUINM.
                Sql_Is = "IF OBJECT_ID('FK_INM_3_MAE','F') IS NULL ALTER TABLE INM WITH NOCHECK ADD CONSTRAINT FK_INM_3_MAE FOREIGN KEY (ACUINM) REFERENCES MAE (CLVMAE)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If
            If Not Se_Sustituye_Tabla("PRO") Then
                ' FK_CPR_PRO ignores Haz_Susti_Tablas.
                Sql_Is = "IF OBJECT_ID('FK_CPR_PRO','F') IS NULL ALTER TABLE CPR WITH NOCHECK ADD CONSTRAINT FK_CPR_PRO FOREIGN KEY (PROCPR) REFERENCES PRO (CODPRO)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            If Not Se_Sustituye_Tabla("CLI") Then
                ' VCLI rows must name an existing client.
                Sql_Is = "IF OBJECT_ID('FK_VCLI_CLI','F') IS NULL ALTER TABLE VCLI WITH NOCHECK ADD CONSTRAINT FK_VCLI_CLI FOREIGN KEY (CLIVCLI) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            If Empresa("OFTA") Then
                ' This key is added for one company only and is never dropped here.
                Sql_Is = "IF OBJECT_ID('FK_O_INF_CLI','F') IS NULL ALTER TABLE O_INF WITH NOCHECK ADD CONSTRAINT FK_O_INF_CLI FOREIGN KEY (CLIO_INF) REFERENCES CLI (CODCLI)" &
                    "       ON DELETE NO ACTION ON UPDATE NO ACTION "
                Sql = ""
                Mensajeerror = False
                Hayerror = True
                Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)
            End If

            ' RIT rows must match an ITE row by BALRIT and CO1RIT.
            Sql_Is = "IF OBJECT_ID('FK_RIT_ITE_CO1','F') IS NULL ALTER TABLE RIT WITH NOCHECK ADD CONSTRAINT FK_RIT_ITE_CO1 FOREIGN KEY (BALRIT,CO1RIT) REFERENCES ITE (BALITE,CO1ITE)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' Both RIT columns are matched against the same ITE key columns, BALITE and CO1ITE.
            Sql_Is = "IF OBJECT_ID('FK_RIT_ITE_CO2','F') IS NULL ALTER TABLE RIT WITH NOCHECK ADD CONSTRAINT FK_RIT_ITE_CO2 FOREIGN KEY (BALRIT,CO2RIT) REFERENCES ITE (BALITE,CO1ITE)" &
                "       ON DELETE NO ACTION ON UPDATE NO ACTION "
            Sql = ""
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql, Mensajeerror, Hayerror)

            ' HUE numbers only have to be non-zero.
            Sql_Is = "IF OBJECT_ID('HUE_RESTRICCIONES','C') IS NOT NULL ALTER TABLE HUE DROP CONSTRAINT HUE_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE HUE WITH NOCHECK ADD CONSTRAINT HUE_RESTRICCIONES CHECK (NUMHUE <> 0) "
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The series tables restrict the prefix of each series code to the document prefixes
            ' of their header tables.
            Sql_Is = "IF OBJECT_ID('SERCRC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCRC DROP CONSTRAINT SERCRC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Example: CODSERCRC 'PR1' passes, 'FA1' fails, and a NULL passes.
            Sql = "ALTER TABLE SERCRC WITH NOCHECK ADD CONSTRAINT SERCRC_RESTRICCIONES CHECK (SUBSTRING(CODSERCRC,1,2) IN ('PR') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The order series allow 'PE' prefixes and the single code 'TIP'.
            Sql_Is = "IF OBJECT_ID('SERCPC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCPC DROP CONSTRAINT SERCPC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Series codes for this table must start with 'PE' or be exactly 'TIP'.
            Sql = "ALTER TABLE SERCPC WITH NOCHECK ADD CONSTRAINT SERCPC_RESTRICCIONES CHECK (SUBSTRING(CODSERCPC,1,2) IN ('PE') OR CODSERCPC = 'TIP' )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The delivery note series allow 'AL' and 'TI'.
            Sql_Is = "IF OBJECT_ID('SERCAC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCAC DROP CONSTRAINT SERCAC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Series prefixes here match the AL/TI document prefixes allowed in CAC. The PIZZA
            ' widening applies only to CAC itself, not to its series.
            Sql = "ALTER TABLE SERCAC WITH NOCHECK ADD CONSTRAINT SERCAC_RESTRICCIONES CHECK (SUBSTRING(CODSERCAC,1,2) IN ('AL','TI') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The invoice series allow 'FA'.
            Sql_Is = "IF OBJECT_ID('SERCFC_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCFC DROP CONSTRAINT SERCFC_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            ' Example: CODSERCFC 'FA2' passes, while 'AB' fails.
            Sql = "ALTER TABLE SERCFC WITH NOCHECK ADD CONSTRAINT SERCFC_RESTRICCIONES CHECK (SUBSTRING(CODSERCFC,1,2) IN ('FA') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The supplier quote series allow 'PR'.
            Sql_Is = "IF OBJECT_ID('SERCRP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCRP DROP CONSTRAINT SERCRP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE SERCRP WITH NOCHECK ADD CONSTRAINT SERCRP_RESTRICCIONES CHECK (SUBSTRING(CODSERCRP,1,2) IN ('PR') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The supplier order series allow 'PE' only, without the 'TIP' code.
            Sql_Is = "IF OBJECT_ID('SERCPP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCPP DROP CONSTRAINT SERCPP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE SERCPP WITH NOCHECK ADD CONSTRAINT SERCPP_RESTRICCIONES CHECK (SUBSTRING(CODSERCPP,1,2) IN ('PE') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)


            ' The supplier delivery note series allow 'AL' only.
            Sql_Is = "IF OBJECT_ID('SERCAP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCAP DROP CONSTRAINT SERCAP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE SERCAP WITH NOCHECK ADD CONSTRAINT SERCAP_RESTRICCIONES CHECK (SUBSTRING(CODSERCAP,1,2) IN ('AL') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

            ' The supplier invoice series allow 'FA', the last rule refreshed in this method.
            Sql_Is = "IF OBJECT_ID('SERCFP_RESTRICCIONES','C') IS NOT NULL ALTER TABLE SERCFP DROP CONSTRAINT SERCFP_RESTRICCIONES"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql_Is, Sql_Si_R, Mensajeerror, Hayerror)
            Sql = "ALTER TABLE SERCFP WITH NOCHECK ADD CONSTRAINT SERCFP_RESTRICCIONES CHECK (SUBSTRING(CODSERCFP,1,2) IN ('FA') )"
            Mensajeerror = False
            Hayerror = True
            Datos.Sql(Sql, Sql_Si_R, Mensajeerror, Hayerror)

        End If
    End Sub

End Module
