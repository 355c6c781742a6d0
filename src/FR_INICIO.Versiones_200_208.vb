' Upgrades the database schema one step at a time from version 200 to 208, with each Sub moving
' the stored version forward by exactly one. Every step follows the same path. It derives the next
' version string from the shared MiVersion field, marks the VERSION row with an "X" prefix, logs
' and shows progress, and runs its statements through Sql. It then writes the new version and
' stores it back in MiVersion. Each step takes its target from MiVersion, not from its own name,
' so the steps must run in ascending order, each only when MiVersion holds the version it starts
' from.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_207_208()
        Dim NuevaVer As String, Contador As Integer
        ' Characters 3 to 5 of MiVersion are the step counter. If MiVersion held "01207", Mid
        ' gives "207", Contador becomes 208, and NuevaVer is "01" plus "208" = "01208". A
        ' non-numeric counter makes Val return 0, so the result would end in "001".
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        ' The "X" prefix stays in VERSION until the final UPDATE below succeeds, so a run that
        ' stops partway leaves the version string marked rather than claiming the new version.
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        ' DoEvents lets the Abriendo label and the wait cursor repaint before the statements below
        ' block the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Errors are ignored only when Iniciando7 is True. Otherwise a failing statement that Sql
        ' does not handle itself stops the step before the version is advanced.
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' ALTER statements pass through Arregla_Sql before execution, while the plain UPDATE and
        ' DELETE statements in these steps are sent as written.
        Sql(Arregla_Sql("ALTER TABLE ART ADD TE3ART CHAR(65)"), "-N")

        ' MiVersion is updated before the next step runs because that step computes its own target
        ' from it. Skipping this assignment would make the following step recompute the same
        ' version.
        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' The pattern at the start and end of every step is the same as in Version_207_208; only the
    ''' statements in the middle differ.
    ''' </summary>
    Sub Version_206_207()
        Dim NuevaVer As String, Contador As Integer
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Each column name is the prefix (CLP for the four C?C tables, PRP for the four C?P
        ' tables) followed by the table name, e.g. CLP + CRC gives CLPCRC.
        Sql(Arregla_Sql("ALTER TABLE Crc ADD CLPCRC INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE Cpc ADD CLPCPC INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE Cac ADD CLPCAC INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE Cfc ADD CLPCFC INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE Crp ADD PRPCRP INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE Cpp ADD PRPCPP INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE Cap ADD PRPCAP INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE Cfp ADD PRPCFP INT"), "-N")

        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_205_206()
        Dim NuevaVer As String, Contador As Integer
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Adds a single text column to CORTC; nothing else in this step touches data.
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD MODCORTC CHAR(15)"), "-N")

        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Besides new columns, this step repairs the BRALETRO-RECPRE task action, clears E01 to E03 and
    ''' resets SELCFGRAM for AGE and BCO. None of these depend on the columns added after them.
    ''' </summary>
    Sub Version_204_205()
        Dim NuevaVer As String, Contador As Integer
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        ' ****************************************************************************************************************
        ' COMENTARIO: Repararemos la acción incorrecta (VLR=0)
        ' ****************************************************************************************************************
        Sql("UPDATE CFGTAR SET ACCCFGTAR = '(FUN-RECALC-PRE=(FUN-CALC-FECHA=!HOY|-|360)|!HOY|S|||)' WHERE NOMCFGTAR = 'BRALETRO-RECPRE'")
        ' These DELETEs have no WHERE clause, so E01, E02 and E03 are emptied completely, and
        ' again every time this step is run.
        Sql("DELETE FROM E01")
        Sql("DELETE FROM E02")
        Sql("DELETE FROM E03")
        ' Only rows whose FICCFGRAM is AGE or BCO get SELCFGRAM set to "*"; other CFGRAM rows keep
        ' their value.
        Sql("UPDATE CFGRAM SET SELCFGRAM = '*' WHERE FICCFGRAM = 'AGE'")
        Sql("UPDATE CFGRAM SET SELCFGRAM = '*' WHERE FICCFGRAM = 'BCO'")

        ' ****************************************************************************************************************
        ' COMENTARIO: Fecha de vencimiento diferido
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE CRC ADD FECVACRC DATE"), "-N")
        ' The same FECVA column prefix is added to all eight C?C and C?P tables, with the table
        ' name appended as in Version_206_207.
        Sql(Arregla_Sql("ALTER TABLE CPC ADD FECVACPC DATE"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CAC ADD FECVACAC DATE"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CFC ADD FECVACFC DATE"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CRP ADD FECVACRP DATE"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CPP ADD FECVACPP DATE"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CAP ADD FECVACAP DATE"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CFP ADD FECVACFP DATE"), "-N")

        ' ****************************************************************************************************************
        ' COMENTARIO: Crearemos campos para asociar DIE con BCO
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE DIE ADD ENTDIE CHAR(4)"), "-N")
        ' ENTDIE, SUCDIE, DIGDIE and CCBDIE are fixed-width text of 4, 4, 2 and 10 characters.
        Sql(Arregla_Sql("ALTER TABLE DIE ADD SUCDIE CHAR(4)"), "-N")
        Sql(Arregla_Sql("ALTER TABLE DIE ADD DIGDIE CHAR(2)"), "-N")
        Sql(Arregla_Sql("ALTER TABLE DIE ADD CCBDIE CHAR(10)"), "-N")

        ' ****************************************************************************************************************
        ' COMENTARIO: Diferencia en CFP
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE CFP ADD DIFBAICFP DECIMAL"), "-N")
        ' Both difference columns go only on CFP, not on the other seven tables of the family.
        Sql(Arregla_Sql("ALTER TABLE CFP ADD DIFIVACFP DECIMAL"), "-N")

        ' ****************************************************************************************************************
        ' COMENTARIO: OPEART para el TicketBai
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE ART ADD OPEART INT"), "-N")

        ' ****************************************************************************************************************
        ' COMENTARIO: AGC para el Intrastat
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE AGC ADD TXTAGC CHAR(50)"), "-N")
        ' The four AGC columns are independent of each other, so a failure on one under Iniciando7
        ' still lets the rest be attempted.
        Sql(Arregla_Sql("ALTER TABLE AGC ADD CLAAGC CHAR(1)"), "-N")
        Sql(Arregla_Sql("ALTER TABLE AGC ADD FECAGC DATE"), "-N")
        Sql(Arregla_Sql("ALTER TABLE AGC ADD RETAGC CHAR(1)"), "-N")

        ' ****************************************************************************************************************
        ' COMENTARIO: Calculo de comision por margen
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE AGE ADD CALCOMAGE CHAR(1)"), "-N")

        ' The version is advanced only after every statement above has been issued, including the
        ' data repairs that run before the column additions.
        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_203_204()
        Dim NuevaVer As String, Contador As Integer
        ' Same derivation as above: the counter "203" in MiVersion becomes 204, prefixed by the
        ' first two characters.
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' As in the other steps, On Error Resume Next applies to the rest of this Sub only when
        ' Iniciando7 is set.
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' ****************************************************************************************************************
        ' COMENTARIO: Calculo de dias en alquileres, maquinas, etc
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIAALQART INT"), "-N")
        ' The rental fields come as a day count plus two amount/day pairs (ALQ1/DIAALQ1 and
        ' ALQ2/DIAALQ2), all on ART.
        Sql(Arregla_Sql("ALTER TABLE ART ADD ALQ1ART DECIMAL"), "-N")
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIAALQ1ART INT"), "-N")
        Sql(Arregla_Sql("ALTER TABLE ART ADD ALQ2ART DECIMAL"), "-N")
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIAALQ2ART INT"), "-N")

        ' ****************************************************************************************************************
        ' COMENTARIO: Columna para agrupar facturas de clientes
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE CLI ADD CLIFACCLI INT"), "-N")

        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_202_203()
        Dim NuevaVer As String, Contador As Integer
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        ' ****************************************************************************************************************
        ' COMENTARIO: Para evitar que repita articulos en un pedido
        ' ****************************************************************************************************************
        If SqlServer Then
            Sql("DROP INDEX PDDET.[I_PDDET]", "-N")
        Else
            Sql("DROP INDEX I_PDDET ON PDDET", "-N")
        End If
        ' The index is now UNIQUE over document, type, number and line. If PDDET already holds
        ' duplicate rows for those four columns, creation fails and the step continues without the
        ' index.
        Sql("CREATE UNIQUE INDEX I_PDDET ON PDDET(DOCPDDET, TIPPDDET, NUMPDDET, LINPDDET)", "-N")

        ' The new status column on TC1 is added empty; no UPDATE in this step fills it.
        Sql(Arregla_Sql("ALTER TABLE TC1 ADD ESTTC1 CHAR(1)"), "-N")

        ' ****************************************************************************************************************
        ' COMENTARIO: Para asignar horas a pedidos
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE PDCAB ADD HORPDCAB DECIMAL"), "-N")

        ' DF1DF2 must exist before the UPDATE below can fill it, so this ALTER has to stay ahead
        ' of it.
        Sql(Arregla_Sql("ALTER TABLE DF2 ADD DF1DF2 CHAR(15)"), "-N")
        ' Copies CODDF1 into each DF2 row whose DF1 row matches on document, type and CFA, only
        ' for DF1 lines numbered below 20. DF2 rows with no such match keep DF1DF2 empty.
        Sql("UPDATE DF2,DF1 SET DF1DF2 = CODDF1 WHERE DOCDF1 = DOCDF2 AND TIPDF1 = TIPDF2 AND CFADF1 = CFADF2 AND LINDF1 < 20", "-N")

        ' From here on every step ends identically: store the new version in memory and in
        ' VERSION, then report it.
        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_201_202()
        Dim NuevaVer As String, Contador As Integer
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Adds five CORTC columns, four of them 20-character text and TOTCCORTC as INT.
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD SERMOCORTC CHAR(20)"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD PRE1CORTC CHAR(20)"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD PRE2CORTC CHAR(20)"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD PRE3CORTC CHAR(20)"), "-N")
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD TOTCCORTC INT"), "-N")

        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_200_201()
        Dim NuevaVer As String, Contador As Integer
        ' This is the first step in the file's chain, so MiVersion must already hold a counter of
        ' 200 when it is called, or the version written will not be 201.
        Contador = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVer = Mid(MiVersion, 1, 2) + Format(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + NuevaVer & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With errors suppressed, an ALTER on an already-existing column is skipped and the
        ' version still advances.
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' ****************************************************************************************************************
        ' COMENTARIO: Creamos un campo para asignar el lugar de recogida a los pedidos de compra
        ' ****************************************************************************************************************
        Sql(Arregla_Sql("ALTER TABLE DORTM ADD COLDORTM CHAR(4)"), "-N")

        ' After this line MiVersion ends in 201, which is the starting point Version_201_202
        ' expects.
        MiVersion = NuevaVer
        Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'")
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

End Class
