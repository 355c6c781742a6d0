' Refreshes up to ten indicator buttons on the form from stored configuration, and fills per-user
' work tables and datasets with manufacturing and material needs. Actualiza_Semaforos calls
' Valor_Semaforo once per configured button to run that button's query, then compares the result
' with two thresholds to choose one of three images. The routines that rebuild the NECFAB, WCFADPC
' and WCFAMAT tables first delete the rows keyed by Glo_Usu, so each call replaces the current
' user's earlier results. Comprueba_Fabricacion_Cpc fills the datasets the caller passes in.
Partial Public Class FR_MANT

#Region "FR_MANT"
    Inherits System.Windows.Forms.Form
#End Region

#Region " Windows Form Designer generated code "
#End Region

#Region "Actualiza_Semaforos"
    ''' <summary>
    ''' Buttons are named SEM01 to SEM10; numbers whose button does not exist on the form are
    ''' skipped untouched. A button is shown only when it has a configured code and its
    ''' configuration lookup leaves encontrado False, and it is hidden in the other cases. Visib
    ''' records whether at least one button was shown.
    ''' </summary>
    Private Sub Actualiza_Semaforos()
        Dim i As Short
        Dim Ds As Data.DataSet = Nothing
        Dim Val_Sem As Double
        Dim Visib As Boolean
        Dim encontrado As Boolean

        Rarena()
        Visib = False
        For i = 1 To 10
            If Existe_Boton("SEM" & Format(i, "00")) Then
                If Not Nada(Par("SEM" & Format(i, "00")), False) Then
                    ' The configuration code comes from the parameter of the same name as the
                    ' button. Only the listed columns are requested, and every later read uses the
                    ' first row of the first table.
                    Ds = Datos.Get_CfgSem(encontrado,
                                            Par("SEM" & Format(i, "00")),
                                            "CODCFGSEM,DESCFGSEM,MENCFGSEM,ACCCFGSEM,CONCFGSEM,AMACFGSEM,ROJCFGSEM", False)
                    If encontrado = False Then
                        Visib = True
                        Boton("SEM" & Format(i, "00")).Text = Ds.Tables(0).Rows(0)("MENCFGSEM")
                        Boton("SEM" & Format(i, "00")).Acc = Ds.Tables(0).Rows(0)("ACCCFGSEM")
                        ' CONCFGSEM holds the query whose first value drives the image choice. An
                        ' empty query gives 0, which then picks the image for the lowest range.
                        Val_Sem = Valor_Semaforo(Ds.Tables(0).Rows(0)("CONCFGSEM"))
                        ToolTip1.SetToolTip(Boton("SEM" & Format(i, "00")), Ds.Tables(0).Rows(0)("DESCFGSEM"))
                        Boton("SEM" & Format(i, "00")).TextAlign = ContentAlignment.MiddleRight
                        ' Three separate checks choose the image. With AMACFGSEM 10 and ROJCFGSEM
                        ' 20, a value of 5 loads T_ver, 15 loads T_ama, and 20 or more loads
                        ' T_roj. If AMACFGSEM is above ROJCFGSEM, more than one check can match,
                        ' and the later image replaces the earlier one.
                        If Val_Sem < Valor(Ds.Tables(0).Rows(0)("AMACFGSEM")) Then
                            ' The Base64 text is decoded into a memory stream, which is then
                            ' loaded as the button image. The same pattern repeats for each of the
                            ' three images.
                            Dim bytDatos As Byte() = System.Convert.FromBase64String(T_ver)
                            Dim ms As IO.MemoryStream = New IO.MemoryStream
                            ms.Write(bytDatos, 0, bytDatos.Length)
                            Boton("SEM" & Format(i, "00")).Image = Image.FromStream(ms, True, False)
                            Boton("SEM" & Format(i, "00")).ImageAlign = ContentAlignment.MiddleLeft
                        End If
                        If Val_Sem >= Valor(Ds.Tables(0).Rows(0)("AMACFGSEM")) And Val_Sem < Valor(Ds.Tables(0).Rows(0)("ROJCFGSEM")) Then
                            Dim bytDatos As Byte() = System.Convert.FromBase64String(T_ama)
                            Dim ms As IO.MemoryStream = New IO.MemoryStream
                            ms.Write(bytDatos, 0, bytDatos.Length)
                            Boton("SEM" & Format(i, "00")).Image = Image.FromStream(ms, True, False)
                            Boton("SEM" & Format(i, "00")).ImageAlign = ContentAlignment.MiddleLeft
                        End If
                        If Val_Sem >= Valor(Ds.Tables(0).Rows(0)("ROJCFGSEM")) Then
                            Dim bytDatos As Byte() = System.Convert.FromBase64String(T_roj)
                            Dim ms As IO.MemoryStream = New IO.MemoryStream
                            ms.Write(bytDatos, 0, bytDatos.Length)
                            Boton("SEM" & Format(i, "00")).Image = Image.FromStream(ms, True, False)
                            Boton("SEM" & Format(i, "00")).ImageAlign = ContentAlignment.MiddleLeft
                        End If
                        Boton("SEM" & Format(i, "00")).Visible = True
                    Else
                        Boton("SEM" & Format(i, "00")).Visible = False
                    End If
                Else
                    Boton("SEM" & Format(i, "00")).Visible = False
                End If
            End If
        Next
        ' ACTUASEM is hidden only when no indicator was shown. When at least one is visible, its
        ' current visibility is left as it is.
        If Not Visib And Existe_Boton("ACTUASEM") Then
            Boton("ACTUASEM").Visible = Visib
        End If

        ' Rnormal is paired with the Rarena call at the start and runs only if the loop finishes
        ' without an exception.
        Rnormal()
        If Not Ds Is Nothing Then
            Ds.Dispose()
            Ds = Nothing
        End If

    End Sub
#End Region

#Region "Valor_Semaforo"
    ''' <summary>
    ''' Returns the first column of the first row produced by the condition after Traduce_Campos has
    ''' rewritten it. It returns 0 for an empty condition, a result with no tables, or a result with
    ''' no rows. For example, a query returning a single row whose first value is 42 yields 42.
    ''' </summary>
    Private Function Valor_Semaforo(ByVal Condicion As String) As Double
        Dim d2 As DataSet
        Dim Val_Sem As Double = 0
        If Nada(Condicion, False) Then : Valor_Semaforo = 0 : Exit Function : End If
        Condicion = Traduce_Campos(Condicion, False)
        d2 = Sel(Condicion, "", "", False, False, "", "", False)
        If d2.Tables.Count > 0 Then
            If d2.Tables(0).Rows.Count > 0 Then Val_Sem = Valor(d2.Tables(0).Rows(0).Item(0))
        End If
        d2.Dispose() : d2 = Nothing

        Valor_Semaforo = Val_Sem

    End Function
#End Region

#Region "Comprueba_Fabricacion_Necesidad"
    ''' <summary>
    ''' Rebuilds the current user's NECFAB rows with the articles whose projected stock falls short,
    ''' per article and warehouse. Only inventoried articles that appear as ARTDES in DES rows whose
    ''' material is within MatIni to MatFin are included.
    ''' </summary>
    Public Sub Comprueba_Fabricacion_Necesidad(ArtIni As String, ArtFin As String, FamIni As String, FamFin As String, MatIni As String, MatFin As String)
        Dim Ds As DataSet
        Dim Dr As DataRow
        Dim Dr2 As DataRow
        Dim Tb As New DataTable
        ' Removing the user's earlier rows first keeps the regenerated list from mixing with a
        ' previous run. The single quotes in the user name are doubled for the SQL literal.
        Sql("DELETE FROM NECFAB WHERE USUNECFAB = '" & Replace(Glo_Usu, "'", "''") & "'", "", False, True)
        ' NECCNECFAB sums ENT-SAL+PSP-PSC-MIN for each article and warehouse. For example,
        ' 50-40+0-0-30 gives -20. The WHERE clause selects individual ARA rows that are below
        ' their minimum or have a negative weight projection, before grouping. The article and
        ' family fragments are appended straight after that condition. The material fragment is
        ' the subquery's only condition and passes through Quita_and.
        Ds = Sel("SELECT ARTARA,MAX(DESART) AS DESART,ALMARA,SUM(ENTARA-SALARA+PSPARA-PSCARA-MINARA) AS NECCNECFAB, SUM(PESARA+PSPPARA-PSCPARA) AS NECPNECFAB FROM " &
                "ARA INNER JOIN ART ON ARTARA = CODART INNER JOIN (SELECT DISTINCT ARTDES FROM DES WHERE " & Quita_and(Construct(MatIni & ":" & MatFin, "MATDES", "A", False)) & " ) X ON ARTARA = X.ARTDES" &
                " WHERE INVART = 'S' AND (ENTARA-SALARA+PSPARA-PSCARA < MINARA OR PESARA+PSPPARA-PSCPARA < 0) " & Construct(ArtIni & ":" & ArtFin, "CODART", "A", False) &
                Construct(FamIni & ":" & FamFin, "FAMART", "A", False) & " GROUP BY ARTARA, ALMARA ", "", "", False, False, "", "", False)
        For Each Dr In Ds.Tables(0).Rows
            Dr2 = New_row("NECFAB")
            ' The key is the current maximum plus one, read again for every row. Each row
            ' therefore depends on the previous Graba having been stored before the next Max_Campo
            ' call.
            Dr2("CODNECFAB") = 1 + Max_Campo("NECFAB", "CODNECFAB", "", "")
            Dr2("USUNECFAB") = Glo_Usu
            Dr2("ARTNECFAB") = Dr("ARTARA")
            Dr2("DESNECFAB") = Dr("DESART")
            Dr2("ALMNECFAB") = Dr("ALMARA")
            ' The shortage is stored with its sign flipped, so the -20 above becomes 20. The FAB
            ' columns start with the same values as the NEC columns.
            Dr2("NECCNECFAB") = -Dr("NECCNECFAB")
            Dr2("FABCNECFAB") = -Dr("NECCNECFAB")
            Dr2("NECPNECFAB") = -Dr("NECPNECFAB")
            Dr2("FABPNECFAB") = -Dr("NECPNECFAB")
            Graba("NECFAB", Dr2, "A", "", False, "", "", "", "", "")
        Next
    End Sub
#End Region

#Region "Comprueba_Fabricacion_Cpc"
    ''' <summary>
    ''' Fills WNecMat with a new table of per-material totals and replaces WNecArt twice. The first
    ''' WNecArt holds the needs returned by Necesidades_Cpc and is used for the totals. The caller
    ''' receives only the CPC lines assigned at the end.
    ''' </summary>
    Public Sub Comprueba_Fabricacion_Cpc(ByRef WNecMat As DataSet, ByRef WNecArt As DataSet, FecIni As String, FecFin As String, CliIni As String, CliFin As String, DieIni As String, DieFin As String, ArtIni As String, ArtFin As String, PriCli As String, FamIni As String, FamFin As String, MatIni As String, MatFin As String, FeeIni As String, FeeFin As String, AgeIni As String, AgeFin As String, TipCliIni As String, TipCliFin As String, NumIni As String, NumFin As String)
        Dim Ds As DataSet
        Dim Dr As DataRow
        Dim DrN As DataRow
        Dim Dc As DataColumn

        Dim Pedi As Double
        Dim TbArt As String
        Dim Tb As New DataTable

        WNecArt = Necesidades_Cpc(FecIni, FecFin, CliIni, CliFin, DieIni, DieFin, ArtIni, ArtFin, PriCli, FamIni, FamFin, MatIni, MatFin, FeeIni, FeeFin, AgeIni, AgeFin, TipCliIni, TipCliFin, NumIni, NumFin)

        ' The table is added to the caller's dataset under the name "Table". WNecMat must already
        ' exist and must not already contain a table of that name, because DataTableCollection.Add
        ' rejects a duplicate name.
        Tb = New DataTable
        Tb.TableName = "Table"
        Dc = New DataColumn
        Dc.DataType = System.Type.GetType("System.String")
        Dc.ColumnName = "CODART"
        Dc.MaxLength = 20
        Tb.Columns.Add(Dc)
        Dc = New DataColumn
        Dc.DataType = System.Type.GetType("System.String")
        Dc.ColumnName = "DESART"
        Dc.MaxLength = 65
        Tb.Columns.Add(Dc)
        Dc = New DataColumn
        Dc.DataType = System.Type.GetType("System.Double")
        Dc.ColumnName = "EXIST"
        Tb.Columns.Add(Dc)
        Dc = New DataColumn
        Dc.DataType = System.Type.GetType("System.Double")
        Dc.ColumnName = "PESO"
        Tb.Columns.Add(Dc)
        Dc = New DataColumn
        Dc.DataType = System.Type.GetType("System.Double")
        Dc.ColumnName = "NECES"
        Tb.Columns.Add(Dc)
        Dc = New DataColumn
        Dc.DataType = System.Type.GetType("System.Double")
        Dc.ColumnName = "UNIPED"
        Tb.Columns.Add(Dc)
        Dc = New DataColumn
        Dc.DataType = System.Type.GetType("System.Double")
        Dc.ColumnName = "UNIPOS"
        Tb.Columns.Add(Dc)
        WNecMat.Tables.Add(Tb)

        Dim Necesidad As Double
        Dim Aviso As Boolean


        '------------ LEEMOS LOS ARTICULOS -------------
        TbArt = ""
        ' With the DRARETO setting, articles whose code begins with any of the listed
        ' two-character prefixes are left out of the scan.
        If Empresa("DRARETO") Then TbArt = " WHERE SUBSTRING(CODART,1,2) NOT IN ('01','02','03','04','05','06','07','22','23','24','25','26','27','28','29','30')"

        Ds = Sel("SELECT CODART,DESART,ENTART,SALART,PSPART,PSCART,KOUART, DBO.FN_PESO_TEO(CODART,0) AS PESOTEO FROM ART " & TbArt, "", "", False, False, "", "", False)
        For Each Dr In Ds.Tables(0).Rows

            ' Both totals are sums over the WNecArt rows whose MATL68 equals the article code.
            Necesidad = Total_Ds(WNecArt, "CANMATL68", "MATL68 = '" & Dr("CODART") & "'", 2)
            Pedi = Total_Ds(WNecArt, "CANPEDL68", "MATL68 = '" & Dr("CODART") & "'", 2)
            Aviso = False
            ' With DRARETO, any matching row in WNecArt sets Aviso, so the article is listed even
            ' if one of the two totals is zero.
            If Empresa("DRARETO") Then If UBound(WNecArt.Tables(0).Select("MATL68 = '" & Dr("CODART") & "'")) <> -1 Then Aviso = True
            ' Without Aviso, an article is listed only when both its need and its ordered quantity
            ' are non-zero.
            If (Necesidad <> 0 And Pedi <> 0) Or Aviso Then

                DrN = WNecMat.Tables(0).NewRow
                With DrN
                    .Item("CODART") = Dr("CODART")
                    .Item("DESART") = Dr("DESART")
                    .Item("EXIST") = Valor(Dr("ENTART") - Dr("SALART") + Dr("PSPART") - Dr("PSCART"))
                    .Item("PESO") = Valor(Dr("PESOTEO"))
                    .Item("NECES") = Necesidad
                    .Item("UNIPED") = Pedi
                    ' UNIPOS scales either the theoretical weight (when KOUART is K) or the stock
                    ' by the ordered share of the need. For example, stock 100 with 30 ordered of
                    ' a need of 60 gives 50. When the need is zero, UNIPOS is not assigned.
                    If Necesidad <> 0 Then
                        If Dr("KOUART") = "K" Then
                            .Item("UNIPOS") = .Item("PESO") * (Pedi / Necesidad)
                        Else
                            .Item("UNIPOS") = .Item("EXIST") * (Pedi / Necesidad)
                        End If
                    End If

                    QuitarNulos(DrN, True, False, "")
                    WNecMat.Tables(0).Rows.Add(DrN)
                End With
            End If
        Next

        '--------- ANALIZAMOS LAS LINEAS DE CPC -----------
        WNecArt = Lineas_DPC_Fabricacion(FecIni, FecFin, CliIni, CliFin, DieIni, DieFin, ArtIni, ArtFin, PriCli, FamIni, FamFin, FeeIni, FeeFin, "", AgeIni, AgeFin, TipCliIni, TipCliFin, NumIni, NumFin)

    End Sub
#End Region

#Region "Comprueba_Fabricacion_Cpc_Existencias"
    ''' <summary>
    ''' Rebuilds the current user's WCFADPC line list and WCFAMAT material totals. It accumulates
    ''' the material demand of each CPC line in turn and records the lines whose materials still fit
    ''' the stock. Stock "N" records the lines regardless of stock.
    ''' </summary>
    Public Sub Comprueba_Fabricacion_Cpc_Existencias(ByRef WNecMat As DataSet, ByRef WNecArt As DataSet, FecIni As String, FecFin As String, CliIni As String, CliFin As String, DieIni As String, DieFin As String, ArtIni As String, ArtFin As String, PriCli As String, FamIni As String, FamFin As String, FeeIni As String, FeeFin As String, AgeIni As String, AgeFin As String, TipCliIni As String, TipCliFin As String, Stock As String, NumIni As String, NumFin As String)
        Dim Ds As DataSet
        Dim Ds2 As DataSet
        Dim Ds3 As DataSet
        Dim Ds4 As DataSet
        Dim Dr As DataRow
        Dim Dr2 As DataRow
        Dim DrN As DataRow
        Dim DrN2 As DataRow
        Dim Cantidad As Double
        Dim NoAutos As Boolean
        Dim Tb As New DataTable
        Dim encontrado As Boolean

        'Actualizamos la tabla de lineas de CPC no autorizados
        Sql("DELETE FROM WCFADPC WHERE USUWCFADPC = '" & Replace(Glo_Usu, "'", "''") & "'", "", False, True)
        Sql("DELETE FROM WCFAMAT WHERE USUWCFAMAT = '" & Replace(Glo_Usu, "'", "''") & "'", "", False, True)


        '--------- ANALIZAMOS LAS LINEAS DE CPC -----------
        Ds3 = Lineas_DPC_Fabricacion(FecIni, FecFin, CliIni, CliFin, DieIni, DieFin, ArtIni, ArtFin, PriCli, FamIni, FamFin, FeeIni, FeeFin, "S", AgeIni, AgeFin, TipCliIni, TipCliFin, NumIni, NumFin)
        For Each Dr In Ds3.Tables(0).Rows
            DrN = New_row("WCFADPC")
            DrN("USUWCFADPC") = Glo_Usu
            DrN("DOCWCFADPC") = Dr("DOCDPC")
            DrN("TIPWCFADPC") = Dr("TIPDPC")
            DrN("CDCWCFADPC") = Dr("CDCDPC")
            DrN("LINWCFADPC") = Dr("LINDPC")
            DrN("CLIWCFADPC") = Dr("CLICPC")
            DrN("NOMWCFADPC") = Dr("NOMCLI")
            DrN("FECWCFADPC") = Dr("FECCPC")
            DrN("FEEWCFADPC") = Dr("FEECPC")
            DrN("CODWCFADPC") = Dr("CODDPC")
            DrN("DESWCFADPC") = Dr("DESDPC")
            DrN("CANWCFADPC") = Dr("CANDPC")
            DrN("PESWCFADPC") = Dr("PESO")
            DrN("VOLWCFADPC") = Dr("VOLUMEN")
            DrN("TOTWCFADPC") = Dr("TOTDPC")
            DrN("SELWCFADPC") = "S"
            QuitarNulos(DrN, True, False, "")

            ' NoAutos stays True unless some inventoried material's accumulated need would exceed
            ' its stock.
            NoAutos = True
            Ds2 = Sel("SELECT CODART, DESART, ISNULL(AGRSNART,'') AS AGRSNART, INVART, ENTART, SALART FROM ART WHERE CODART = '" & Replace(DrN("CODWCFADPC").ToString, "'", "''") & "'", "", "", False, False, "", "", False)
            ' For articles without AGRSNART "S", a line with an empty LINRELDPC is broken into its
            ' DES components. A line with a LINRELDPC value counts the article itself.
            If Ds2.Tables(0).Rows(0).Item("AGRSNART") <> "S" Then
                If Nada(Dr("LINRELDPC"), True) Then
                    Ds4 = Get_Des_All(encontrado, DrN("CODWCFADPC"), "0", "0", "", "*", False)
                    For Each Dr2 In Ds4.Tables(0).Rows
                        Ds = Get_Art(encontrado, Dr2.Item("MATDES"), "INVART,ENTART,SALART", False)
                        If Ds.Tables(0).Rows(0).Item("INVART") = "S" Then
                            ' Ds2 is reused here for the existing WCFAMAT row. The article row
                            ' read just above is not needed again in this branch.
                            Ds2 = Sel("SELECT * FROM WCFAMAT WHERE USUWCFAMAT = '" & Replace(Glo_Usu, "'", "''") & "' AND CODWCFAMAT = '" & Replace(Dr2.Item("MATDES").ToString, "'", "''") & "'", "", "", False, False, "", "", False)
                            If Ds2.Tables(0).Rows.Count = 0 Then
                                DrN2 = New_row("WCFAMAT")
                                DrN2("USUWCFAMAT") = Glo_Usu
                                DrN2("CODWCFAMAT") = Dr2.Item("MATDES")
                                DrN2("DESWCFAMAT") = Dr2.Item("DESDES")
                                ' Stock is set only when the material row is first created. An
                                ' existing row keeps its stored stock and accumulated need.
                                DrN2("EXIWCFAMAT") = Ds.Tables(0).Rows(0).Item("ENTART") - Ds.Tables(0).Rows(0).Item("SALART")
                                QuitarNulos(DrN2, True, False, "")
                            Else
                                DrN2 = Ds2.Tables(0).Rows(0)
                            End If
                            ' For example, 5 units of a line using 4 units of a component each
                            ' gives 20. If that component has stock 100 and 80 already
                            ' accumulated, 100 < 100 is false, so the line still fits and the need
                            ' becomes 100. Any further demand on that component then fails.
                            Cantidad = Dr.Item("CANDPC") * Dr2.Item("CANDES")
                            If Ds.Tables(0).Rows(0).Item("INVART") = "S" And (DrN2.Item("EXIWCFAMAT") < DrN2.Item("NECWCFAMAT") + Cantidad) Then NoAutos = False
                            DrN2.Item("NECWCFAMAT") = DrN2.Item("NECWCFAMAT") + Cantidad
                            Graba("WCFAMAT", DrN2, "", "", False, "", "", "", "", "")
                        End If
                    Next
                    ' The line is recorded only after all its components have been counted, so a
                    ' single short component excludes it unless Stock is "N".
                    If NoAutos Or Stock = "N" Then
                        Graba("WCFADPC", DrN, "", "", False, "", "", "", "", "")
                    End If
                Else
                    ' In this branch Ds2 still holds the article row from the lookup above. Only
                    ' the material totals are updated here; the line is not written to WCFADPC.
                    If Ds2.Tables(0).Rows(0).Item("INVART") = "S" Then
                        Ds = Sel("SELECT * FROM WCFAMAT WHERE USUWCFAMAT = '" & Replace(Glo_Usu, "'", "''") & "' AND CODWCFAMAT = '" & Replace(DrN("CODWCFADPC").ToString, "'", "''") & "'", "", "", False, False, "", "", False)
                        If Ds.Tables(0).Rows.Count = 0 Then
                            DrN2 = New_row("WCFAMAT")
                            DrN2("USUWCFAMAT") = Glo_Usu
                            DrN2("CODWCFAMAT") = Ds2.Tables(0).Rows(0).Item("CODART")
                            DrN2("DESWCFAMAT") = Ds2.Tables(0).Rows(0).Item("DESART")
                            DrN2("EXIWCFAMAT") = Ds2.Tables(0).Rows(0).Item("ENTART") - Ds2.Tables(0).Rows(0).Item("SALART")
                            QuitarNulos(DrN2, True, False, "")
                        Else
                            DrN2 = Ds.Tables(0).Rows(0)
                        End If
                        Cantidad = Dr.Item("CANDPC")
                        If (Ds2.Tables(0).Rows(0).Item("INVART") = "S" And (DrN2.Item("EXIWCFAMAT") < DrN2.Item("NECWCFAMAT") + Cantidad)) Then NoAutos = False
                        DrN2.Item("NECWCFAMAT") = DrN2.Item("NECWCFAMAT") + Cantidad
                        Graba("WCFAMAT", DrN2, "", "", False, "", "", "", "", "")
                    End If
                End If
            ElseIf NoAutos Or Stock = "N" Then
                If Nada(Dr("LINRELDPC"), True) Then
                    Graba("WCFADPC", DrN, "", "", False, "", "", "", "", "")
                End If
            End If
        Next

    End Sub
#End Region

End Class
