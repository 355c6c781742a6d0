Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expands the order lines in Wds into material requirements and appends one row to Wlis for
    ''' each component found. When DRARETO is active, a component that has its own escandallo is
    ''' expanded again by recursion. Rows from every level go into the same Wlis table, so that
    ''' table must already have the L68 columns.
    ''' </summary>
    Public Sub Necesidades_Cpc_Recursiva(ByVal Wds As DataSet, ByVal MatIni As String, ByVal MatFin As String, ByRef Wlis As DataSet)
        Dim Fila As DataRow
        Dim Fila_Dpc As DataRow
        Dim Fila_Fabri As DataRow
        Dim Wds_Fabri As DataSet
        Dim Wds_PpaFabri As DataSet
        Dim Can_Fabri As Double
        Dim Can_Calculo As Double
        ' Each row must carry the DPC columns read below (CODDPC, CLICPC, KOUDPC, CANDPC, PESDPC,
        ' CANFABDPC and the document keys), as the rows returned by Lineas_DPC_Fabricacion do.
        For Each Fila_Dpc In Wds.Tables(0).Rows
            QuitarNulos(Fila_Dpc)
            ' The CES check runs once and its answer is cached in Accesos_Varios as CLICES=S or
            ' CLICES=N. Later rows and recursive calls read the cache instead of querying again.
            If InStr(Accesos_Varios, "CLICES") = 0 Then
                Wds = Datos.Sel("SELECT TOP 1 CLICES FROM CES WHERE CLICES <> 0", "")
                If Wds.Tables(0).Rows.Count = 0 Then
                    Accesos_Varios += "|CLICES=N"
                Else
                    Accesos_Varios += "|CLICES=S"
                End If
            End If
            ' With client-specific structures, the client's own DES lines are tried first. If the
            ' client has none, the lines with CLIDES = 0 are used instead.
            If InStr(Accesos_Varios, "CLICES=S") > 0 Then
                Wds_Fabri = Datos.Sel("SELECT DES.*, ENTART-SALART AS EXIS, DBO.FN_PESO(MATDES,0) AS PESO " & _
                                      "FROM DES INNER JOIN ART ON MATDES = CODART " & _
                                      "WHERE CLIDES = " & Fila_Dpc.Item("CLICPC") & " AND " & _
                                      "ARTDES = '" & Replace(Fila_Dpc.Item("CODDPC"), "'", "''") & "'" & _
                                      Construct(MatIni & ":" & MatFin, "MATDES", "A"))
                If Wds_Fabri.Tables(0).Rows.Count = 0 Then
                    Wds_Fabri = Datos.Sel("SELECT DES.*, ENTART-SALART AS EXIS, DBO.FN_PESO(MATDES,0) AS PESO " & _
                                          "FROM DES INNER JOIN ART ON MATDES = CODART " & _
                                          "WHERE CLIDES = 0 AND " & _
                                          "ARTDES = '" & Replace(Fila_Dpc.Item("CODDPC"), "'", "''") & "'" & _
                                          Construct(MatIni & ":" & MatFin, "MATDES", "A"))
                End If
            Else
                ' Without client-specific structures, the client is not filtered, so every DES
                ' line of the article within the material range is returned.
                Wds_Fabri = Datos.Sel("SELECT DES.*, ENTART-SALART AS EXIS, DBO.FN_PESO(MATDES,0) AS PESO " & _
                                      "FROM DES INNER JOIN ART ON MATDES = CODART " & _
                                      "WHERE ARTDES = '" & Replace(Fila_Dpc.Item("CODDPC"), "'", "''") & "'" & _
                                      Construct(MatIni & ":" & MatFin, "MATDES", "A"))
            End If
            If Wds_Fabri.Tables(0).Rows.Count > 0 Then
                Can_Fabri = 0
                ' KOUDPC = "K" drives the line by weight (PESDPC); any other value drives it by
                ' quantity (CANDPC).
                If Fila_Dpc.Item("KOUDPC") = "K" Then
                    Can_Fabri = Fila_Dpc.Item("PESDPC")
                Else
                    Can_Fabri = Fila_Dpc.Item("CANDPC")
                End If
                If Empresa("DRARETO") Then
                    If Mid(Fila_Dpc.Item("CODDPC"), 1, 2) = "01" AndAlso Fila_Dpc.Table.Columns.Contains("STOCK") Then
                        ' Can_Fabri cancels out, so the result is PSCART - STOCK - PSPART +
                        ' CANFABDPC. For example, PSCART 10, STOCK 4, PSPART 2 and CANFABDPC 1
                        ' give 5. Rows built by the recursive SELECT have no STOCK column, so only
                        ' top-level lines get this adjustment.
                        Can_Fabri = Can_Fabri - Fila_Dpc.Item("STOCK") + (Fila_Dpc.Item("PSCART") - Can_Fabri) - Fila_Dpc.Item("PSPART") + Fila_Dpc.Item("CANFABDPC")
                        Can_Fabri = F_Redon(Can_Fabri, 1, True)
                    End If
                End If
                ' A zero or negative need adds no rows for this line and does not recurse.
                If Can_Fabri > 0 Then
                    For Each Fila_Fabri In Wds_Fabri.Tables(0).Rows
                        Fila = Wlis.Tables(0).NewRow
                        With Fila
                            .Item("DOCL68") = Fila_Dpc.Item("DOCDPC")
                            .Item("TIPL68") = Fila_Dpc.Item("TIPDPC")
                            .Item("CDCL68") = Fila_Dpc.Item("CDCDPC")
                            .Item("LINL68") = Fila_Dpc.Item("LINDPC")
                            .Item("ARTL68") = Fila_Dpc.Item("CODDPC")
                            .Item("CANPEDL68") = Can_Fabri
                            .Item("MATL68") = Fila_Fabri.Item("MATDES")
                            ' The weight factor PESDES is used only for weight-driven lines whose
                            ' component has a non-zero PESDES. Otherwise the quantity factor
                            ' CANDES applies.
                            If Fila_Dpc.Item("KOUDPC") = "K" And Fila_Fabri.Item("PESDES") <> 0 Then
                                .Item("CANMATL68") = Can_Fabri * Fila_Fabri.Item("PESDES")
                                If Empresa("DRARETO") Then
                                    .Item("CANMATL68") = .Item("CANMATL68") - Fila_Fabri.Item("PESO")
                                End If
                            Else
                                .Item("CANMATL68") = Can_Fabri * Fila_Fabri.Item("CANDES")
                                ' For GALLATIA, a component with no quantity factor but a weight
                                ' factor falls back to the weight, even on a quantity-driven line.
                                If Empresa("GALLATIA") Then
                                    If Fila_Fabri.Item("CANDES") = 0 And Fila_Fabri.Item("PESDES") <> 0 Then
                                        .Item("CANMATL68") = Can_Fabri * Fila_Fabri.Item("PESDES")
                                    End If
                                End If
                                If Empresa("DRARETO") Then
                                    ' Existing stock (EXIS) is subtracted only from components
                                    ' that are themselves manufactured, that is, those with an
                                    ' escandallo.
                                    If Datos.Tiene_Escandallo(Fila_Fabri.Item("MATDES")) Then
                                        .Item("CANMATL68") = .Item("CANMATL68") - Fila_Fabri.Item("EXIS")
                                    End If
                                End If
                            End If
                            If Empresa("DRARETO") Then
                                If Valor(Fila_Fabri.Item("DIYDES")) = 28 Then   'CONTENEDOR
                                    .Item("CANMATL68") = .Item("CANMATL68") * Valor(Par("DIGAPAR2")) 'CANTIDAD CONTENEDOR
                                End If
                                .Item("CANMATL68") = F_Redon(.Item("CANMATL68"), 1, True)
                            End If
                        End With
                        QuitarNulos(Fila)
                        Wlis.Tables(0).Rows.Add(Fila)
                        ' Only DRARETO goes deeper, and only for materials with their own
                        ' escandallo. Recursion ends when a material has no escandallo, no DES
                        ' lines or no positive need, so the structure must not loop back on
                        ' itself.
                        If Empresa("DRARETO") Then
                            If Datos.Tiene_Escandallo(Fila.Item("MATL68")) Then
                                ' The planned number of runs for the child level is the parent's
                                ' CANFABDPC scaled by DIGAPAR1 and then rounded.
                                Can_Calculo = Fila_Dpc.Item("CANFABDPC") * Valor(Par("DIGAPAR1")) 'fabricaciones a planificar
                                Can_Calculo = F_Redon(Can_Calculo, 1, True)
                                ' Builds a one-row dataset with literal values shaped like a DPC
                                ' line. It keeps the parent's document keys, client, KOUDPC and
                                ' PESDPC, sets CODDPC to the component and sets CANDPC to the
                                ' requirement just computed. The text values have their quotes
                                ' doubled so they can sit inside the SQL literals.
                                Wds_PpaFabri = Datos.Sel("SELECT " & Fila_Dpc.Item("CLICPC") & " AS CLICPC , '" & _
                                                         Replace(Fila_Dpc.Item("DOCDPC"), "'", "''") & "' AS DOCDPC,'" & Replace(Fila_Dpc.Item("TIPDPC"), "'", "''") & "' AS TIPDPC, " & _
                                                         Fila_Dpc.Item("CDCDPC") & " AS CDCDPC, " & _
                                                         Fila_Dpc.Item("LINDPC") & " AS LINDPC,'" & _
                                                         Replace(Fila.Item("MATL68"), "'", "''") & "' AS CODDPC,'" & _
                                                         Replace(Fila_Dpc.Item("KOUDPC"), "'", "''") & "' AS KOUDPC," & _
                                                         Valor_Update(Fila.Item("CANMATL68")) & " AS CANDPC," & _
                                                         Valor_Update(Fila_Dpc.Item("PESDPC")) & " AS PESDPC," & _
                                                         Valor_Update(Can_Calculo) & " AS CANFABDPC ")
                                ' Rows added by the recursive call land in Wlis right after the
                                ' parent's component row, so each sub-level follows the row that
                                ' caused it.
                                Necesidades_Cpc_Recursiva(Wds_PpaFabri, MatIni, MatFin, Wlis)
                            End If
                        End If
                    Next Fila_Fabri
                End If
            End If
        Next Fila_Dpc
    End Sub
    
    ''' <summary>
    ''' Returns the order lines that still need manufacturing, as two sets joined by UNION ALL. The
    ''' lines come with the article stock and the PSCART and PSPART figures that
    ''' Necesidades_Cpc_Recursiva uses.
    ''' </summary>
    Public Function Lineas_DPC_Fabricacion(ByVal FecIni As String, ByVal FecFin As String,
                                           ByVal CliIni As String, ByVal CliFin As String,
                                           ByVal DieIni As String, ByVal DieFin As String,
                                           ByVal ArtIni As String, ByVal ArtFin As String,
                                           ByVal PriCli As String,
                                           ByVal FamIni As String, ByVal FamFin As String,
                                           ByVal FeeIni As String, ByVal FeeFin As String,
                                           ByVal SoloArtConEscandallo As String,
                                           ByVal AgeIni As String, ByVal AgeFin As String,
                                           ByVal TipCliIni As String, ByVal TipCliFin As String,
                                           ByVal NumIni As String, ByVal NumFin As String) As DataSet
        Dim Wcon As String = ""
        Dim Warttpv As String
        ' Only lines with an empty LOTDPC are selected.
        Wcon += " AND LOTDPC = '' "
        Wcon += Construct(FecIni & ":" & FecFin, "FECCPC", "F")
        ' The FEECPC, client type and number ranges are added only when both ends are filled. The
        ' family range below is added when either end is filled.
        If Not Nada(FeeIni) And Not Nada(FeeFin) Then
            Wcon += Construct(FeeIni & ":" & FeeFin, "FEECPC", "F")
        End If
        Wcon += Construct(CliIni & ":" & CliFin, "CLICPC", "N")
        Wcon += Construct(DieIni & ":" & DieFin, "DIECPC", "N")
        Wcon += Construct(ArtIni & ":" & ArtFin, "CODDPC", "A")
        Wcon += Construct(AgeIni & ":" & AgeFin, "AGECPC", "N")
        If Not Nada(TipCliIni) And Not Nada(TipCliFin) Then
            Wcon += Construct(TipCliIni & ":" & TipCliFin, "TIPCLI", "A")
        End If
        If Not Nada(NumIni) And Not Nada(NumFin) Then
            Wcon += Construct(NumIni & ":" & NumFin, "NUMCPC", "A")
        End If
        If Not Nada(PriCli) Then
            Wcon += Construct(Condicion_Pipes(PriCli), "PRICLI", "A")
        End If
        ' Writes to the database on every call, before the query runs. Clients whose PRICLI is
        ' null, or compares as a string outside '1' to '4', are set to '4', so the PRICLI filter
        ' sees a value for every client.
        Datos.Sql("UPDATE CLI SET PRICLI = '4' WHERE (PRICLI IS NULL) OR (PRICLI < '1' OR PRICLI > '4')")
        If Not Nada(FamIni) Or Not Nada(FamFin) Then
            Wcon += Construct(FamIni & ":" & FamFin, "FAMART", "N")
        End If

        If Not Empresa("NORDEDEX") And Not Empresa("RENRARIX") Then
            ' Fills an empty FEECPC with FECCPC on orders that are not in state X. This runs
            ' before the SELECT, so orders that had no FEECPC can still match the FEECPC range in
            ' Wcon. NORDEDEX and RENRARIX skip this step.
            Datos.Sql("UPDATE CPC SET FEECPC = FECCPC WHERE ( FEECPC IS NULL) AND ESTCPC <> 'X'")
        End If

        ' The escandallo is looked up by CESART when it is set, otherwise by the line's own
        ' article. The join is used only in the first half of the union.
        If SoloArtConEscandallo = "S" Then
            Warttpv = " INNER JOIN CES ON CASE WHEN ISNULL(CESART,'') = '' THEN CODDPC ELSE CESART END = ARTCES "
        Else
            Warttpv = ""
        End If
        ' The first set holds ordinary lines and the second holds AGRSNART = 'S' or related lines
        ' (LINRELDPC). The second set never applies the escandallo join, so those lines come back
        ' even when SoloArtConEscandallo is "S". Both halves share the same column list and the
        ' same Wcon, and each keeps only lines where CA1DPC differs from CANDPC (unit lines) or
        ' PE1DPC differs from PESDPC (weight lines).
        Return Datos.Sel("SELECT * FROM (" & _
                           "SELECT DPC.*, ENTART-SALART AS STOCK, PSCART, PSPART, CLICPC, FECCPC, FEECPC, " & _
                           "NOMCLI, CASE WHEN PESDPC <> 0 THEN PESDPC ELSE PESART*CANDPC END AS PESO, " & _
                           "VOLART*CANDPC AS VOLUMEN" & _
                           " FROM DPC " & _
                             "INNER JOIN CPC ON DOCDPC = DOCCPC AND TIPDPC = TIPCPC AND CDCDPC = NUMCPC " & _
                             "INNER JOIN ART ON CODDPC = CODART " & _
                             "INNER JOIN CLI ON CLICPC = CODCLI " & Warttpv & _
                         " WHERE " & _
                                 "ISNULL(AGRSNART,'N') <> 'S' AND ISNULL(LINRELDPC,0) = 0 AND " & _
                                 "ISNULL(BLQCLI,'') <> 'S' AND " & _
                                 "ESTCPC <> 'X' AND " & _
                                 "ISNULL(DF1CDPC,0) = 0 " & Wcon & _
                                 " AND INVART = 'S'" & _
                                 " AND ((CA1DPC <> CANDPC AND KOUDPC = 'U') OR (PE1DPC <> PESDPC AND KOUDPC = 'K')) " & _
                           ") X UNION ALL(" & _
                           "SELECT DPC.*, ENTART-SALART AS STOCK, PSCART, PSPART, CLICPC, FECCPC, FEECPC, " & _
                           "NOMCLI, CASE WHEN PESDPC <> 0 THEN PESDPC ELSE PESART*CANDPC END AS PESO, " & _
                           "VOLART*CANDPC AS VOLUMEN" & _
                           " FROM DPC " & _
                             "INNER JOIN CPC ON DOCDPC = DOCCPC AND TIPDPC = TIPCPC AND CDCDPC = NUMCPC " & _
                             "INNER JOIN ART ON CODDPC = CODART " & _
                             "INNER JOIN CLI ON CLICPC = CODCLI" & _
                         " WHERE " & _
                                 "( ISNULL(AGRSNART,'N') = 'S' OR ISNULL(LINRELDPC,0) <> 0 ) AND " & _
                                 "ISNULL(BLQCLI,'') <> 'S' AND " & _
                                 "ESTCPC <> 'X' AND " & _
                                 "ISNULL(DF1CDPC,0) = 0 " & Wcon & _
                                 " AND INVART = 'S'" & _
                                 " AND ((CA1DPC <> CANDPC AND KOUDPC = 'U') OR (PE1DPC <> PESDPC AND KOUDPC = 'K')) " & _
                           ")")
    End Function


End Class
