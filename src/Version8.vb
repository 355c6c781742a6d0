' Installs SQL Server triggers that stop invoice data from being changed once an invoice is marked
' VeriFactu 'OK' or holds a fingerprint. Triggers_VeriFactu drops and recreates each trigger by
' name, so running it again replaces the definitions instead of failing on existing objects. The
' header tables CFC and CAC block deletes, amount changes and changes to a fingerprint that is
' already set. The line tables DFC and DAC block inserts, deletes and amount changes on lines
' whose header is locked. The CAC/DAC triggers depend on a 'TIC' row in CAC, the CLI trigger
' depends on Se_Sustituye_Tabla("CLI"), and every rejection raises a severity 16 error and rolls
' back the caller's transaction.
Partial Module Version8

    ''' <summary>
    ''' Each trigger is built in the same two steps: drop any trigger of that name, then CREATE
    ''' TRIGGER. The drop has to come first because CREATE TRIGGER fails if the name already exists.
    ''' WITH ENCRYPTION stores each definition encrypted, so it cannot be read back from the catalog
    ''' as text.
    ''' </summary>
    Public Sub Triggers_VeriFactu()

        ' Both variables are Strings and are reused for every trigger in turn. NTrigger goes into
        ' both the object name and the error message, so the user sees which trigger stopped the
        ' statement.
        Dim NTrigger, Sql As String

        ' ##########  CFC 
        ' DELETE
        NTrigger = "TR_VF_CFC_DEL"
        ' The lookup filters SYSOBJECTS on TYPE = 'TR', so only a trigger with this name is
        ' dropped; another kind of object with the same name is left in place.
        Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
        ' The drop is sent in its own call because SQL Server requires CREATE TRIGGER to be the
        ' first statement of its batch. Putting the drop and the create in one string would make
        ' the create fail.
        Datos.Sql(Sql, "", False, True)
        ' The whole DELETE is rejected if any one row is marked 'OK' or has a fingerprint. For
        ' example, deleting 10 invoices where only one has VFHUECFC set deletes none of them. NULL
        ' counts as empty in both tests. ROLLBACK TRANSACTION undoes the caller's whole open
        ' transaction, not just this statement. SET NOCOUNT ON keeps the trigger's row counts out
        ' of the client's results. @MENJALMERA is CHAR(150), so a longer message would be cut
        ' off.
        Sql = "CREATE TRIGGER " & NTrigger & " ON CFC WITH ENCRYPTION " &
                    "FOR DELETE AS " &
                    "    SET NOCOUNT ON " &
                    "DECLARE @MENJALMERA CHAR(150)  " &
                    "IF EXISTS (SELECT TOP 1 DOCCFC FROM DELETED WHERE (ISNULL(DELETED.VFESTCFC,'') = 'OK' OR ISNULL(DELETED.VFHUECFC,'') <> '')) " &
                    "BEGIN " &
                    "	SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE BORRAR FACTURA CFC. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13) " &
                    "	RAISERROR (@MENJALMERA, 16, 1)  " &
                    "	ROLLBACK TRANSACTION " &
                    "END  "
        Datos.Sql(Sql, "", False, True)
        ' UPDATE
        NTrigger = "TR_VF_CFC_UPD"
        Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
        Datos.Sql(Sql, "", False, True)
        ' UPDATE(col) is true whenever the column appears in the SET list, even if its value stays
        ' the same. For that reason the inner EXISTS pairs INSERTED with DELETED on DOCCFC, TIPCFC
        ' and NUMCFC and compares the values. For example, SET TOTCFC = TOTCFC on a locked invoice
        ' passes, but changing BAICFC from 100 to 120 is rejected. NULL and 0 count as equal. The
        ' lock state is read from INSERTED, that is, the row after the update.
        Sql = "CREATE TRIGGER " & NTrigger & " ON CFC WITH ENCRYPTION " &
                    "FOR UPDATE AS " &
                    "    SET NOCOUNT ON " &
                    "DECLARE @MENJALMERA CHAR(150)  " &
                    "IF UPDATE (TOTCFC) OR UPDATE(DCOCFC) OR UPDATE(DPPCFC) OR UPDATE(DESCFC) OR UPDATE(IIVCFC) OR UPDATE(BAICFC) " &
                    "BEGIN " &
                    "   IF EXISTS (SELECT TOP 1 INSERTED.DOCCFC FROM INSERTED INNER JOIN DELETED ON INSERTED.DOCCFC = DELETED.DOCCFC AND INSERTED.TIPCFC = DELETED.TIPCFC AND INSERTED.NUMCFC = DELETED.NUMCFC " &
                    "    WHERE (ISNULL(INSERTED.VFESTCFC,'') = 'OK' OR ISNULL(INSERTED.VFHUECFC,'') <> '') AND " &
                    "    ( " &
                    "		ISNULL(INSERTED.BAICFC,0) <> ISNULL(DELETED.BAICFC,0) OR " &
                    "		ISNULL(INSERTED.IIVCFC,0) <> ISNULL(DELETED.IIVCFC,0) OR " &
                    "		ISNULL(INSERTED.DCOCFC,0) <> ISNULL(DELETED.DCOCFC,0) OR " &
                    "		ISNULL(INSERTED.DPPCFC,0) <> ISNULL(DELETED.DPPCFC,0) OR " &
                    "		ISNULL(INSERTED.DESCFC,0) <> ISNULL(DELETED.DESCFC,0) OR " &
                    "		ISNULL(INSERTED.TOTCFC,0) <> ISNULL(DELETED.TOTCFC,0)     ) ) " &
                    "   BEGIN    " &
                    "		SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE MODIFICAR CFC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                    "		RAISERROR (@MENJALMERA, 16, 1)  " &
                    "		ROLLBACK TRANSACTION " &
                    "	END  " &
                    "END " &
                    "IF UPDATE (VFHUECFC) " &
                    "BEGIN " &
                    "   IF EXISTS (SELECT TOP 1 INSERTED.DOCCFC FROM INSERTED INNER JOIN DELETED ON INSERTED.DOCCFC = DELETED.DOCCFC AND INSERTED.TIPCFC = DELETED.TIPCFC AND INSERTED.NUMCFC = DELETED.NUMCFC " &
                    "    WHERE (ISNULL(DELETED.VFHUECFC,'') <> '' AND ISNULL(INSERTED.VFHUECFC,'') <> ISNULL(DELETED.VFHUECFC,''))) " &
                    "    BEGIN    " &
                    "		SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE MODIFICAR LA HUELLA ACTUAL VFHUECFC. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                    "		RAISERROR (@MENJALMERA, 16, 1)  " &
                    "		ROLLBACK TRANSACTION " &
                    "	END  " &
                    "END  "
        ' A fingerprint may be written once while VFHUECFC is empty or NULL, but after that it
        ' cannot be replaced or cleared. For example, '' to 'ABC' passes, while 'ABC' to 'XYZ' or
        ' 'ABC' to '' is rejected. This second block runs even when the amount block above has
        ' already rolled back.
        Datos.Sql(Sql, "", False, True)
        ' ############ DFC
        ' DELETE
        NTrigger = "TR_VF_DFC_DEL"
        ' The DFC triggers protect invoice lines. Line rows have no lock columns of their own, so
        ' every test reads VFESTCFC and VFHUECFC from the parent CFC row.
        Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
        Datos.Sql(Sql, "", False, True)
        ' Each deleted line is joined to its header on DOCDFC = DOCCFC, TIPDFC = TIPCFC and CDCDFC
        ' = NUMCFC. Only lines with a non-zero TOTDFC are protected. Deleting a line whose total
        ' is 0 or NULL from a locked invoice passes, but a line of 50 rejects the whole statement.
        ' A line with no matching header row does not join, so it is never blocked.
        Sql = "CREATE TRIGGER " & NTrigger & " ON DFC WITH ENCRYPTION " &
                    "FOR DELETE AS " &
                    "    SET NOCOUNT ON " &
                    "DECLARE @MENJALMERA CHAR(150)  " &
                    "IF EXISTS (SELECT TOP 1 DELETED.DOCDFC FROM DELETED INNER JOIN CFC ON DELETED.DOCDFC = CFC.DOCCFC AND DELETED.TIPDFC = CFC.TIPCFC AND DELETED.CDCDFC = CFC.NUMCFC " &
                    "WHERE (ISNULL(CFC.VFESTCFC,'') = 'OK' OR ISNULL(CFC.VFHUECFC,'') <> '') AND ISNULL(DELETED.TOTDFC,0) <> 0) " &
                    "BEGIN " &
                    "	SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE BORRAR LÍNEA DFC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                    "	RAISERROR (@MENJALMERA, 16, 1)  " &
                    "	ROLLBACK TRANSACTION " &
                    "END   "
        Datos.Sql(Sql, "", False, True)
        ' INSERT
        NTrigger = "TR_VF_DFC_INS"
        Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
        Datos.Sql(Sql, "", False, True)
        ' This uses the same header join as the delete trigger, applied to INSERTED. Adding a line
        ' with TOTDFC 0 or NULL to a locked invoice is allowed. Any non-zero total is rejected.
        Sql = "CREATE TRIGGER " & NTrigger & " ON DFC WITH ENCRYPTION " &
                    "FOR INSERT AS " &
                    "    SET NOCOUNT ON " &
                    "DECLARE @MENJALMERA CHAR(150)  " &
                    "IF EXISTS (SELECT TOP 1 INSERTED.DOCDFC FROM INSERTED INNER JOIN CFC ON INSERTED.DOCDFC = CFC.DOCCFC AND INSERTED.TIPDFC = CFC.TIPCFC AND INSERTED.CDCDFC = CFC.NUMCFC  " &
                    "WHERE (ISNULL(CFC.VFESTCFC,'') = 'OK' OR ISNULL(CFC.VFHUECFC,'') <> '') AND ISNULL(INSERTED.TOTDFC,0) <> 0) " &
                    "BEGIN " &
                    "	SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE INSERTAR LÍNEA DFC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                    "	RAISERROR (@MENJALMERA, 16, 1)  " &
                    "	ROLLBACK TRANSACTION " &
                    "END   "
        Datos.Sql(Sql, "", False, True)
        ' UPDATE
        NTrigger = "TR_VF_DFC_UPD"
        Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
        Datos.Sql(Sql, "", False, True)
        ' Each line is paired with its old version through all four keys, including LINDFC, and
        ' with its header through CFC. Only a real change of TOTDFC counts: 30 to 30 passes even
        ' though UPDATE(TOTDFC) is true, while 30 to 35 under a locked header is rejected. No
        ' other line column is checked.
        Sql = "CREATE TRIGGER " & NTrigger & " ON DFC WITH ENCRYPTION " &
                    "FOR UPDATE AS " &
                    "    SET NOCOUNT ON " &
                    "DECLARE @MENJALMERA CHAR(150)  " &
                    "IF UPDATE (TOTDFC)  " &
                    "BEGIN " &
                    "   IF EXISTS (SELECT TOP 1 INSERTED.DOCDFC FROM INSERTED INNER JOIN CFC ON INSERTED.DOCDFC = CFC.DOCCFC AND INSERTED.TIPDFC = CFC.TIPCFC AND INSERTED.CDCDFC = CFC.NUMCFC INNER JOIN DELETED   " &
                    " ON INSERTED.DOCDFC = DELETED.DOCDFC AND INSERTED.TIPDFC = DELETED.TIPDFC AND INSERTED.CDCDFC = DELETED.CDCDFC AND INSERTED.LINDFC = DELETED.LINDFC " &
                    "    WHERE (ISNULL(CFC.VFESTCFC,'') = 'OK' OR ISNULL(CFC.VFHUECFC,'') <> '') AND ISNULL(INSERTED.TOTDFC,0) <> ISNULL(DELETED.TOTDFC,0)) " &
                    "   BEGIN " &
                    "		SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE MODIFICAR DFC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                    "		RAISERROR (@MENJALMERA, 16, 1)  " &
                    "		ROLLBACK TRANSACTION " &
                    "	END  " &
                    "END  "
        Datos.Sql(Sql, "", False, True)
        ' ############ CAC
        Dim DT As DataTable
        ' The CAC and DAC triggers are only installed when CAC already has at least one row with
        ' DOCCAC = 'TIC'. If there is no such row, nothing in the block runs, so any existing
        ' TR_VF_CAC_* or TR_VF_DAC_* triggers are neither dropped nor recreated.
        Sql = "SELECT TOP 1 DOCCAC FROM CAC WHERE DOCCAC = 'TIC'"
        ' Only the first table of the returned DataSet is read, and only its row count matters.
        ' Because of TOP 1 that count is 0 or 1.
        DT = Datos.Sel(Sql, "", "", False, False, "", "", False).Tables(0)
        If DT.Rows.Count <> 0 Then
            ' DELETE
            NTrigger = "TR_VF_CAC_DEL"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
            Datos.Sql(Sql, "", False, True)
            ' This applies the same rule as the CFC delete trigger to the CAC columns VFESTCAC and
            ' VFHUECAC. One locked row among the deleted rows rejects the entire DELETE.
            Sql = "CREATE TRIGGER " & NTrigger & " ON CAC WITH ENCRYPTION " &
                        "FOR DELETE AS " &
                        "    SET NOCOUNT ON " &
                        "DECLARE @MENJALMERA CHAR(150)  " &
                        "IF EXISTS (SELECT TOP 1 NUMCAC FROM DELETED WHERE (ISNULL(DELETED.VFESTCAC,'') = 'OK' OR ISNULL(DELETED.VFHUECAC,'') <> '')) " &
                        "BEGIN " &
                        "	SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE BORRAR FACTURA CAC. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13) " &
                        "	RAISERROR (@MENJALMERA, 16, 1)  " &
                        "	ROLLBACK TRANSACTION " &
                        "END  "
            Datos.Sql(Sql, "", False, True)
            ' UPDATE
            NTrigger = "TR_VF_CAC_UPD"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
            Datos.Sql(Sql, "", False, True)
            ' This mirrors the CFC update trigger. BAICAC, IIVCAC, DCOCAC, DPPCAC, DESCAC and
            ' TOTCAC may not change on a row that is 'OK' or fingerprinted after the update, with
            ' NULL counted as 0. A non-empty VFHUECAC may not be replaced or cleared. Old and new
            ' rows are paired on DOCCAC, TIPCAC and NUMCAC.
            Sql = "CREATE TRIGGER " & NTrigger & " ON CAC WITH ENCRYPTION " &
                        "FOR UPDATE AS " &
                        "    SET NOCOUNT ON " &
                        "DECLARE @MENJALMERA CHAR(150)  " &
                        "IF UPDATE (TOTCAC) OR UPDATE(DCOCAC) OR UPDATE(DPPCAC) OR UPDATE(DESCAC) OR UPDATE(IIVCAC) OR UPDATE(BAICAC) " &
                        "BEGIN " &
                        "   IF EXISTS (SELECT TOP 1 INSERTED.DOCCAC FROM INSERTED INNER JOIN DELETED ON INSERTED.DOCCAC = DELETED.DOCCAC AND INSERTED.TIPCAC = DELETED.TIPCAC AND INSERTED.NUMCAC = DELETED.NUMCAC " &
                        "    WHERE (ISNULL(INSERTED.VFESTCAC,'') = 'OK' OR ISNULL(INSERTED.VFHUECAC,'') <> '') AND " &
                        "    ( " &
                        "		ISNULL(INSERTED.BAICAC,0) <> ISNULL(DELETED.BAICAC,0) OR " &
                        "		ISNULL(INSERTED.IIVCAC,0) <> ISNULL(DELETED.IIVCAC,0) OR " &
                        "		ISNULL(INSERTED.DCOCAC,0) <> ISNULL(DELETED.DCOCAC,0) OR " &
                        "		ISNULL(INSERTED.DPPCAC,0) <> ISNULL(DELETED.DPPCAC,0) OR " &
                        "		ISNULL(INSERTED.DESCAC,0) <> ISNULL(DELETED.DESCAC,0) OR " &
                        "		ISNULL(INSERTED.TOTCAC,0) <> ISNULL(DELETED.TOTCAC,0)     ) ) " &
                        "   BEGIN    " &
                        "		SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE MODIFICAR CAC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                        "		RAISERROR (@MENJALMERA, 16, 1)  " &
                        "		ROLLBACK TRANSACTION " &
                        "	END  " &
                        "END " &
                        "IF UPDATE (VFHUECAC) " &
                        "BEGIN " &
                        "   IF EXISTS (SELECT TOP 1 INSERTED.DOCCAC FROM INSERTED INNER JOIN DELETED ON INSERTED.DOCCAC = DELETED.DOCCAC AND INSERTED.TIPCAC = DELETED.TIPCAC AND INSERTED.NUMCAC = DELETED.NUMCAC " &
                        "    WHERE (ISNULL(DELETED.VFHUECAC,'') <> '' AND ISNULL(INSERTED.VFHUECAC,'') <> ISNULL(DELETED.VFHUECAC,''))) " &
                        "    BEGIN    " &
                        "		SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE MODIFICAR LA HUELLA ACTUAL VFHUECAC. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                        "		RAISERROR (@MENJALMERA, 16, 1)  " &
                        "		ROLLBACK TRANSACTION " &
                        "	END  " &
                        "END  "
            Datos.Sql(Sql, "", False, True)
            ' ############ DAC
            ' DELETE
            NTrigger = "TR_VF_DAC_DEL"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
            Datos.Sql(Sql, "", False, True)
            ' DAC lines are tied to their CAC header through DOCDAC, TIPDAC and CDCDAC. As with
            ' DFC, only lines with a non-zero TOTDAC are protected, and lines without a matching
            ' header pass.
            Sql = "CREATE TRIGGER " & NTrigger & " ON DAC WITH ENCRYPTION " &
                        "FOR DELETE AS " &
                        "    SET NOCOUNT ON " &
                        "DECLARE @MENJALMERA CHAR(150)  " &
                        "IF EXISTS (SELECT TOP 1 DELETED.DOCDAC FROM DELETED INNER JOIN CAC ON DELETED.DOCDAC = CAC.DOCCAC AND DELETED.TIPDAC = CAC.TIPCAC AND DELETED.CDCDAC = CAC.NUMCAC " &
                        "WHERE (ISNULL(CAC.VFESTCAC,'') = 'OK' OR ISNULL(CAC.VFHUECAC,'') <> '') AND ISNULL(DELETED.TOTDAC,0) <> 0) " &
                        "BEGIN " &
                        "	SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE BORRAR LÍNEA DAC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                        "	RAISERROR (@MENJALMERA, 16, 1)  " &
                        "	ROLLBACK TRANSACTION " &
                        "END   "
            Datos.Sql(Sql, "", False, True)
            ' INSERT
            NTrigger = "TR_VF_DAC_INS"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
            Datos.Sql(Sql, "", False, True)
            ' Inserting a DAC line with a total of 0 or NULL under a locked CAC header is allowed.
            ' Any other total rejects the insert.
            Sql = "CREATE TRIGGER " & NTrigger & " ON DAC WITH ENCRYPTION " &
                        "FOR INSERT AS " &
                        "    SET NOCOUNT ON " &
                        "DECLARE @MENJALMERA CHAR(150)  " &
                        "IF EXISTS (SELECT TOP 1 INSERTED.DOCDAC FROM INSERTED INNER JOIN CAC ON INSERTED.DOCDAC = CAC.DOCCAC AND INSERTED.TIPDAC = CAC.TIPCAC AND INSERTED.CDCDAC = CAC.NUMCAC  " &
                        "WHERE (ISNULL(CAC.VFESTCAC,'') = 'OK' OR ISNULL(CAC.VFHUECAC,'') <> '') AND ISNULL(INSERTED.TOTDAC,0) <> 0) " &
                        "BEGIN " &
                        "	SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE INSERTAR LÍNEA DAC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                        "	RAISERROR (@MENJALMERA, 16, 1)  " &
                        "	ROLLBACK TRANSACTION " &
                        "END   "
            Datos.Sql(Sql, "", False, True)
            ' UPDATE
            NTrigger = "TR_VF_DAC_UPD"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
            Datos.Sql(Sql, "", False, True)
            ' Rows are paired with DELETED on the four line keys, including LINDAC. Only an actual
            ' change of TOTDAC on a line under a locked CAC header is rejected, with NULL counted
            ' as 0.
            Sql = "CREATE TRIGGER " & NTrigger & " ON DAC WITH ENCRYPTION " &
                        "FOR UPDATE AS " &
                        "    SET NOCOUNT ON " &
                        "DECLARE @MENJALMERA CHAR(150)  " &
                        "IF UPDATE (TOTDAC)  " &
                        "BEGIN " &
                        "   IF EXISTS (SELECT TOP 1 INSERTED.DOCDAC FROM INSERTED INNER JOIN CAC ON INSERTED.DOCDAC = CAC.DOCCAC AND INSERTED.TIPDAC = CAC.TIPCAC AND INSERTED.CDCDAC = CAC.NUMCAC INNER JOIN DELETED   " &
                        " ON INSERTED.DOCDAC = DELETED.DOCDAC AND INSERTED.TIPDAC = DELETED.TIPDAC AND INSERTED.CDCDAC = DELETED.CDCDAC AND INSERTED.LINDAC = DELETED.LINDAC " &
                        "    WHERE (ISNULL(CAC.VFESTCAC,'') = 'OK' OR ISNULL(CAC.VFHUECAC,'') <> '') AND ISNULL(INSERTED.TOTDAC,0) <> ISNULL(DELETED.TOTDAC,0)) " &
                        "   BEGIN " &
                        "		SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE MODIFICAR DAC CON IMPORTE. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                        "		RAISERROR (@MENJALMERA, 16, 1)  " &
                        "		ROLLBACK TRANSACTION " &
                        "	END  " &
                        "END  "
            Datos.Sql(Sql, "", False, True)
        End If
        ' ################ CLI
        ' Solo daremos UPDATE al CIF y RazónSocial para que exista congruencia entre las facturas del mismo CIF
        If Not Se_Sustituye_Tabla("CLI") Then
            ' CLI gets only an update trigger. When Se_Sustituye_Tabla("CLI") returns True, this
            ' block is skipped and any existing TR_VF_CLI_UPD stays as it is.
            NTrigger = "TR_VF_CLI_UPD"
            ' The drop follows the same pattern as the other tables and runs in its own call, so
            ' the CREATE below is the first statement of its batch.
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NTrigger & "' AND TYPE = 'TR') DROP TRIGGER " & NTrigger
            Datos.Sql(Sql, "", False, True)
            ' Only CIFCLI is compared, so a statement that changes just RZSCLI passes. The outer
            ' test finds an updated customer whose CIF changed and who has an invoice that is 'OK'
            ' or has a fingerprint. The inner test rejects the update only when a customer whose
            ' CIF changed has an invoice that is 'OK' (sent and accepted), as the message says; a
            ' fingerprint alone does not stop a CIF change.
            Sql = "CREATE TRIGGER " & NTrigger & " ON CLI WITH ENCRYPTION " &
                "FOR UPDATE AS " &
                "    SET NOCOUNT ON " &
                "DECLARE @MENJALMERA CHAR(150)  " &
                "IF UPDATE (CIFCLI) OR UPDATE(RZSCLI)  " &
                "BEGIN " &
                "   IF EXISTS (SELECT TOP 1 INSERTED.CODCLI FROM INSERTED INNER JOIN DELETED ON INSERTED.CODCLI = DELETED.CODCLI INNER JOIN CFC ON INSERTED.CODCLI = CFC.CLICFC " &
                "    WHERE (ISNULL(CFC.VFESTCFC,'') = 'OK' OR ISNULL(CFC.VFHUECFC,'') <> '') AND " &
                "    (  " &
                "		ISNULL(INSERTED.CIFCLI,'') <> ISNULL(DELETED.CIFCLI,'')     ) ) " &
                "   BEGIN " &
                "       IF EXISTS (SELECT TOP 1 INSERTED.CODCLI FROM INSERTED INNER JOIN DELETED ON INSERTED.CODCLI = DELETED.CODCLI INNER JOIN CFC ON INSERTED.CODCLI = CFC.CLICFC  " &
                "          WHERE ISNULL(CFC.VFESTCFC,'') = 'OK' AND ISNULL(INSERTED.CIFCLI,'') <> ISNULL(DELETED.CIFCLI,'') ) " &
                "        BEGIN " &
                "		      SET @MENJALMERA = 'Jalmera: ### Aviso VERIFACTU. NO PUEDE MODIFICAR CLI (CIFCLI) CON FACTURAS YA ENVIADAS OK. Operación invalidada. [" & NTrigger & "] ###'+CHAR(13)  " &
                "		      RAISERROR (@MENJALMERA, 16, 1)  " &
                "		      ROLLBACK TRANSACTION " &
                "	   END  " &
                "	END  " &
                "END  "
            ' Customers are matched to invoices only through CODCLI = CLICFC in CFC. Invoices in
            ' CAC therefore never block a CIF change.
            Datos.Sql(Sql, "", False, True)
        End If

    End Sub

End Module
