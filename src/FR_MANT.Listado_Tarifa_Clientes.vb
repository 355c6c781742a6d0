' Builds a per-customer tariff listing as a DataSet holding one table, "L06", and can also export
' it to PDF and Excel. For each customer in the requested range, rows are added in a fixed order.
' First come the CLA lines that apply on Fecha. When Datos is "04", CLA ranges that are not tied
' to a single article are expanded next. When Datos is "01" or "03", article lines priced through
' Precios follow, and the customer's CLF family rows come last. Before adding a CLA or article
' line, the code checks L06 for that customer and article, so a source that comes earlier wins
' over a later one. The finished set is then written to a schema file, handed to Exportar_Listado,
' and exported to a spreadsheet, as the parameters ask.
Imports Meltavia.Comun_Publico
Imports [Select].Pdf
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports System.Drawing.Printing
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports System.Security.Cryptography
Imports MailKit.Net.Imap
Imports MailKit
Imports MimeKit
Imports AxEPELOCXLib
Imports EpsonVB
Imports EPELOCXLib
Imports WinSCP
Imports SigPlusNET
Imports System.Management
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the filled DataSet. Datos chooses which extra sources are merged in. Fichero_Excel
    ''' is ByRef: when the caller passes it empty, the generated export path is written back to it.
    ''' </summary>
    Private Function Listado_Tarifa_Clientes(ByVal CliIni As String, ByVal CliFin As String, ByVal ArtIni As String, ByVal ArtFin As String, ByVal Datos As String, ByVal Fecha As String, ByVal Vigencia As String, ByVal Exporta_Excel As String, ByVal FamIni As String, ByVal FamFin As String, ByVal TarArt As String, ByVal SubIni As String, ByVal SubFin As String, ByVal Abre_Excel As String, ByRef Fichero_Excel As String, ByVal Formato_rpt As String, ByVal Fichero_Pdf As String) As DataSet

        Dim DTsCli As DataSet
        Dim DTsCla As DataSet
        Dim DTrLct As DataRow
        Dim DTrCli As DataRow
        Dim DTrCla As DataRow
        Dim DTrAux As DataRow
        Dim DTrAux1 As DataRow
        Dim Mi_Ds As DataSet = New DataSet
        Dim DTsCti As DataSet
        Dim DTsArt As DataSet
        Dim DTsOfe As DataSet
        Dim DTsAux As DataSet
        Dim DTsSu1 As DataSet
        Dim Arr_DTr_Art() As DataRow
        Dim DTt_Lct As DataTable
        Dim DTc_Lct As DataColumn
        Dim Precio As Double
        Dim Dto1 As Double
        Dim Dto2 As Double
        Dim Dto3 As Double
        Dim Fam As Double
        Dim Vol As Boolean
        Dim Cadena_Sub As String = ""
        Dim TipSub As String
        Dim Cadena_Cli As String
        Dim Cadena_Cla As String
        Dim FicImp As String
        Dim W_Sql As String
        Dim FicEx As String
        Dim Tar As Double
        Dim F_Cadena_Cla As String
        Dim Cargo As String
        Dim H As Short

        F_Cadena_Cla = ""

        Cargo = ""

        Dim Continuar As Boolean

        ' Rarena is paired with Rnormal just before the return.
        Rarena()
        ' The L06 columns are defined by hand. The text lengths of EAN, description and family
        ' name come from Lon_Campo, so they follow the source fields rather than fixed numbers.
        DTt_Lct = New DataTable
        DTt_Lct.TableName = "L06"

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "CLIL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "TIPL06"
        DTc_Lct.MaxLength = 3
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "TIPSUBL06"
        DTc_Lct.MaxLength = 3
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "ARTL06"
        DTc_Lct.MaxLength = 15
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "EANL06"
        DTc_Lct.MaxLength = Lon_Campo("EANART")
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "DESL06"
        DTc_Lct.MaxLength = Lon_Campo("DESART")
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "ENVL06"
        DTc_Lct.MaxLength = 10
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "FAML06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "NOMFAML06"
        DTc_Lct.MaxLength = Lon_Campo("NOMFAM")
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "PREL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "DT1L06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "DT2L06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "DT3L06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "PRIL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "PRFL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "ARIL06"
        DTc_Lct.MaxLength = 15
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "ARFL06"
        DTc_Lct.MaxLength = 15
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "FAIL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "FAFL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "SUIL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "SUFL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "CAIL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "CAFL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.DateTime")
        DTc_Lct.ColumnName = "FEIL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.DateTime")
        DTc_Lct.ColumnName = "FEFL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.String")
        DTc_Lct.ColumnName = "OF3L06"
        DTc_Lct.MaxLength = 15
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "OF4L06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.DateTime")
        DTc_Lct.ColumnName = "FMODCLNL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        DTc_Lct = New DataColumn
        DTc_Lct.DataType = System.Type.GetType("System.Double")
        DTc_Lct.ColumnName = "PIVAL06"
        DTt_Lct.Columns.Add(DTc_Lct)

        Dim Campos As String
        Dim Fic_Tmp As String

        ' Fic_Tmp is passed unchanged to every Precios call below.
        Fic_Tmp = TextoText("DIE" & Fic)

        ' Doubles any single quote so that Fecha can sit inside the quoted date literals of every
        ' query.
        Dim Fecha_Sql As String = Replace(Fecha, "'", "''")

        ' This TARART filter is appended only to the article-pass queries, never to the CLA
        ' queries.
        If TarArt = "S" Then
            Cadena_Cla = " AND TARART = 'S' "
        Else
            Cadena_Cla = ""
        End If

        ' The family names are read once and then looked up in memory with Select for every line.
        ' A family code with no match is shown as "*** NO EXISTE ***".
        DTsSu1 = Meltavia.Datos.Sel("SELECT CODFAM, NOMFAM FROM FAM", "", "", False, False, "", "", False)

        Mi_Ds.Tables.Add(DTt_Lct)

        ' The first Construct fragment after WHERE goes through Quita_and, and later fragments are
        ' appended unchanged. The same pattern is used in every query built here.
        DTsCli = Meltavia.Datos.Sel("SELECT CODCLI, TARCLI, TTACLI FROM CLI WHERE " & Quita_and(Construct(CliIni & ":" & CliFin, "CODCLI", "N", False)), "", "", False, False, "", "", False)

        For Each DTrCli In DTsCli.Tables(0).Rows

            ' FicImp is the value written to TIPL06. It is "CLA" here, changes to "ART" for the
            ' article pass and to "CLF" for the family pass.
            FicImp = "CLA"

            ' A CLA line matches when the customer code falls between CLICLA and CLFCLA. If TTACLI
            ' is set, a line whose range holds the TTACLI code also matches, through the OR group.
            If Nada(DTrCli("TTACLI"), True) Then
                Cadena_Cli = Construct(">=" & DTrCli("CODCLI"), "CLICLA", "N", False) & Construct("<=" & DTrCli("CODCLI"), "CLFCLA", "N", False)
            Else
                Cadena_Cli = " and ((" & Quita_and(Construct(">=" & DTrCli("CODCLI"), "CLICLA", "N", False) & Construct("<=" & DTrCli("CODCLI"), "CLFCLA", "N", False)) & ") OR (" & Quita_and(Construct(">=" & DTrCli("TTACLI"), "CLICLA", "N", False) & Construct("<=" & DTrCli("TTACLI"), "CLFCLA", "N", False)) & "))"
            End If

            F_Cadena_Cla = ""
            ' For one company setting, CLA lines whose OBSCLA is the tariff-variation text are
            ' left out here. They are consulted again later in the article pass.
            If Empresa("BELROTIX") Then F_Cadena_Cla = " AND OBSCLA NOT LIKE 'VARIACION TARIFA' "

            ' With "04", the INNER JOIN on ARICLA <= CODART <= ARFCLA gives one row per article
            ' inside each line's range. Otherwise, the LEFT JOIN on ARICLA = CODART gives one row
            ' per CLA line, and it carries article data only when the range start is itself an
            ' article code. Both queries keep only lines whose FEICLA..FEFCLA window contains
            ' Fecha.
            If Datos = "04" Then
                W_Sql = "SELECT CLA.*, CODART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART,SUBART FROM CLA INNER JOIN ART ON ARICLA <= CODART AND ARFCLA >= CODART WHERE " & Quita_and(Construct(">=" & ArtIni, "ARICLA", "A", False) & Construct("<=" & ArtFin, "ARFCLA", "A", False)) & Cadena_Cli & " AND FEICLA <= '" & Fecha_Sql & "' AND FEFCLA >= '" & Fecha_Sql & "'" & F_Cadena_Cla
            Else
                W_Sql = "SELECT CLA.*, CODART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART,SUBART FROM CLA LEFT OUTER JOIN ART ON ARICLA = CODART WHERE " & Quita_and(Construct(">=" & ArtIni, "ARICLA", "A", False) & Construct("<=" & ArtFin, "ARFCLA", "A", False)) & Cadena_Cli & " AND FEICLA <= '" & Fecha_Sql & "' AND FEFCLA >= '" & Fecha_Sql & "'" & F_Cadena_Cla
            End If

            DTsCla = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)

            For Each DTrCla In DTsCla.Tables(0).Rows
                QuitarNulos(DTrCla, True, False, "")

                With DTrCla
                    ' A row is added only if L06 has no row yet for this customer and article.
                    ' This check gives CLA lines priority over the later passes.
                    If UBound(Mi_Ds.Tables(0).Select("CLIL06 = " & DTrCli("CODCLI") & " AND ART" & "L06" & "='" & .Item("CODART") & "'")) = -1 Then
                        DTrLct = Mi_Ds.Tables(0).NewRow
                        DTrLct("CLIL06") = DTrCli("CODCLI")
                        DTrLct("PRIL06") = .Item("PRICLA")
                        DTrLct("PRFL06") = .Item("PRFCLA")
                        DTrLct("FAIL06") = .Item("FAICLA")
                        DTrLct("FAFL06") = .Item("FAFCLA")
                        DTrLct("SUIL06") = .Item("SUICLA")
                        DTrLct("SUFL06") = .Item("SUFCLA")
                        DTrLct("CAIL06") = .Item("CAICLA")
                        DTrLct("CAFL06") = .Item("CAFCLA")
                        DTrLct("FEIL06") = .Item("FEICLA")
                        DTrLct("FEFL06") = .Item("FEFCLA")
                        DTrLct("TIPL06") = FicImp

                        Tar = 0
                        ' When the CAICLA..CAFCLA range differs from the widest bounds of
                        ' -99999999 and 99999999, its lower bound is passed to Precios as Tar.
                        ' Otherwise Tar stays 0.
                        If DTrLct("CAIL06") <> -99999999.0 Or DTrLct("CAFL06") <> 99999999.0 Then Tar = DTrLct("CAIL06")

                        ' Lines that cover a real article range are priced through Precios. The
                        ' catch-all line, with ARICLA "-" and an ARFCLA beginning "ZZZZ", takes
                        ' its stored NETCLA and DT1CLA..DT3CLA instead. Precio and Dto1..Dto3 are
                        ' read right after either branch, so Precios is relied on to fill them.
                        If DTrCla("ARICLA") <> "-" Or Mid(DTrCla("ARFCLA"), 1, 4) <> "ZZZZ" Then
                            Precios("E", .Item("CODART"), Tar, DTrCli("CODCLI"), Fecha, "", "CFC", 0, .Item("PROART"), .Item("FAMART"), CDbl(.Item("PV1ART")), .Item("PV2ART"), .Item("PV3ART"), .Item("PV4ART"), .Item("PV5ART"), .Item("PV6ART"), .Item("IVAART"), .Item("UNCART"), .Item("DT1ART"), DTrCli("TARCLI"), DTrCli("TTACLI"), Precio, Dto1, Dto2, Dto3, Fam, Vol, "", Cadena(.Item("IOFART")), Cadena(.Item("FOFART")), Fic_Tmp, IdPantalla, False, 0, "", Par("WAL"))
                        Else
                            Precio = DTrCla.Item("NETCLA")
                            Dto1 = DTrCla.Item("DT1CLA")
                            Dto2 = DTrCla.Item("DT2CLA")
                            Dto3 = DTrCla.Item("DT3CLA")
                        End If

                        DTrLct("FAML06") = .Item("FAMART")
                        Arr_DTr_Art = DTsSu1.Tables(0).Select("CODFAM = " & DTrLct("FAML06"))
                        If UBound(Arr_DTr_Art, 1) = -1 Then
                            DTrLct("NOMFAML06") = "*** NO EXISTE ***"
                        Else
                            DTrLct("NOMFAML06") = Arr_DTr_Art(0).Item("NOMFAM")
                        End If

                        ' With no joined article, or for the catch-all line, the row keeps the CLA
                        ' range bounds and shows "-" as the article. Otherwise the range collapses
                        ' to the single article, and the article details and VAT are filled in.
                        If Nada(.Item("CODART"), False) Or (DTrCla("ARICLA") = "-" And Mid(DTrCla("ARFCLA"), 1, 4) = "ZZZZ") Then
                            DTrLct("ARIL06") = .Item("ARICLA")
                            DTrLct("ARFL06") = .Item("ARFCLA")
                            DTrLct("ARTL06") = "-"
                        Else
                            DTrLct("ARIL06") = .Item("CODART")
                            DTrLct("ARFL06") = .Item("CODART")
                            DTrLct("ARTL06") = .Item("CODART")

                            DTrLct("EANL06") = .Item("EANART")
                            ' The VAT rate is a parameter whose key is "IV" followed by the
                            ' article's VAT code, for example Par("IV2") for IVAART 2.
                            DTrLct("PIVAL06") = Par("IV" & .Item("IVAART"))
                            DTrLct("DESL06") = .Item("DESART")
                            DTrLct("ENVL06") = .Item("ENVART")
                        End If

                        DTrLct("PREL06") = Precio
                        DTrLct("DT1L06") = Dto1
                        DTrLct("DT2L06") = Dto2
                        DTrLct("DT3L06") = Dto3
                        DTrLct("OF3L06") = .Item("OF3CLA")
                        DTrLct("OF4L06") = .Item("OF4CLA")

                        ' The later checks override the earlier ones, so the order gives VOL > OFE
                        ' > ART > CLA. For example, an article line with OF4CLA set and a
                        ' non-default CAI/CAF range ends up as "VOL".
                        TipSub = "CLA"

                        If Not Nada(.Item("CODART"), False) Then TipSub = "ART"
                        If Not Nada(DTrLct("OF4L06"), True) Then TipSub = "OFE"
                        If DTrLct("CAIL06") <> -99999999 Or DTrLct("CAFL06") <> 99999999 Then TipSub = "VOL"

                        DTrLct("TIPSUBL06") = TipSub

                        QuitarNulos(DTrLct, True, False, "")
                        Mi_Ds.Tables(0).Rows.Add(DTrLct)
                    End If
                End With
            Next

            ' Second pass for "04". It reads CLA lines for this customer only (not TTACLI) whose
            ' ARICLA..ARFCLA pair is not one single article, shown by CODART IS NULL after the
            ' double-equality join.
            If Datos = "04" Then
                W_Sql = "SELECT CLA.*, CODART, EANART, DESART, ENVART FROM CLA LEFT OUTER JOIN ART ON ARICLA = CODART AND ARFCLA = CODART WHERE " & Quita_and(Construct(">=" & ArtIni, "ARICLA", "A", False) & Construct("<=" & ArtFin, "ARFCLA", "A", False)) & Construct(">=" & DTrCli("CODCLI"), "CLICLA", "N", False) & Construct("<=" & DTrCli("CODCLI"), "CLFCLA", "N", False) & " AND FEICLA <= '" & Fecha_Sql & "' AND FEFCLA >= '" & Fecha_Sql & "' AND CODART IS NULL"
                DTsCla = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)

                For Each DTrAux In DTsCla.Tables(0).Rows
                    ' Each such line is expanded to every article inside its article, family and
                    ' subfamily ranges. These rows get Tar 0, TIPL06 "CLA" and TIPSUBL06 "ART",
                    ' and they skip any article already listed for the customer.
                    W_Sql = "SELECT CODART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART,SUBART FROM ART WHERE " & Quita_and(Construct(DTrAux("ARICLA") & ":" & DTrAux("ARFCLA"), "CODART", "A", False)) & Construct(DTrAux("FAICLA") & ":" & DTrAux("FAFCLA"), "FAMART", "N", False) & Construct(DTrAux("SUICLA") & ":" & DTrAux("SUFCLA"), "SUBART", "A", False)
                    DTsArt = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)

                    For Each DTrCla In DTsArt.Tables(0).Rows
                        With DTrCla
                            QuitarNulos(DTrCla, True, False, "")
                            If UBound(Mi_Ds.Tables(0).Select("CLIL06 = " & DTrCli("CODCLI") & " AND ART" & "L06" & "='" & .Item("CODART") & "'")) = -1 Then
                                DTrLct = Mi_Ds.Tables(0).NewRow
                                DTrLct("CLIL06") = DTrCli("CODCLI")
                                DTrLct("ARIL06") = .Item("CODART")
                                DTrLct("ARFL06") = .Item("CODART")
                                DTrLct("PRIL06") = DTrAux("PRICLA")
                                DTrLct("PRFL06") = DTrAux("PRFCLA")
                                DTrLct("FAIL06") = DTrAux("FAICLA")
                                DTrLct("FAFL06") = DTrAux("FAFCLA")
                                DTrLct("SUIL06") = DTrAux("SUICLA")
                                DTrLct("SUFL06") = DTrAux("SUFCLA")
                                DTrLct("FEIL06") = DTrAux("FEICLA")
                                DTrLct("FEFL06") = DTrAux("FEFCLA")

                                DTrLct("ARTL06") = .Item("CODART")
                                DTrLct("EANL06") = .Item("EANART")
                                DTrLct("PIVAL06") = Par("IV" & .Item("IVAART"))
                                DTrLct("DESL06") = .Item("DESART")
                                DTrLct("ENVL06") = .Item("ENVART")
                                DTrLct("FAML06") = .Item("FAMART")
                                Arr_DTr_Art = DTsSu1.Tables(0).Select("CODFAM = " & DTrLct("FAML06"))
                                If UBound(Arr_DTr_Art, 1) = -1 Then
                                    DTrLct("NOMFAML06") = "*** NO EXISTE ***"
                                Else
                                    DTrLct("NOMFAML06") = Arr_DTr_Art(0).Item("NOMFAM")
                                End If
                                DTrLct("TIPL06") = "CLA"
                                DTrLct("TIPSUBL06") = "ART"

                                Precios("E", .Item("CODART"), 0, DTrCli("CODCLI"), Fecha, "", "CFC", 0, .Item("PROART"), .Item("FAMART"), CDbl(.Item("PV1ART")), .Item("PV2ART"), .Item("PV3ART"), .Item("PV4ART"), .Item("PV5ART"), .Item("PV6ART"), .Item("IVAART"), .Item("UNCART"), .Item("DT1ART"), DTrCli("TARCLI"), DTrCli("TTACLI"), Precio, Dto1, Dto2, Dto3, Fam, Vol, "", Cadena(.Item("IOFART")), Cadena(.Item("FOFART")), Fic_Tmp, IdPantalla, False, 0, "", Par("WAL"))
                                DTrLct("PREL06") = Precio
                                DTrLct("DT1L06") = Dto1
                                DTrLct("DT2L06") = Dto2
                                DTrLct("DT3L06") = Dto3

                                QuitarNulos(DTrLct, True, False, "")

                                Mi_Ds.Tables(0).Rows.Add(DTrLct)
                            End If
                        End With
                    Next
                Next
            End If

            ' The article pass. "03" uses the customer's own article list. "01" uses every article
            ' inside the article, family and subfamily filters.
            If Datos = "01" Or Datos = "03" Then
                FicImp = "ART"

                If Datos = "03" Then
                    F_Cadena_Cla = ""
                    ' Vigencia "2" keeps only CLN rows whose date window contains Fecha. The
                    ' ISNULL defaults let a missing start or end date count as open.
                    If Vigencia = "2" Then
                        F_Cadena_Cla = " AND ISNULL(FEICLN,'01-01-1900') <= '" & Fecha_Sql & "' AND ISNULL(FEFCLN,'31-12-2050') >= '" & Fecha_Sql & "'"
                    End If

                    'por subfamilias
                    If Not Nada(SubIni, False) Or Not Nada(SubFin, False) Then
                        Cadena_Sub = Construct(SubIni & ":" & SubFin, "SUBART", "A", False)
                    End If

                    If Empresa("NORBEFEN") Or Empresa("DALLETRO") Then
                        ' In these company branches, the customer's articles come from VI_CLI_AR
                        ' instead of CLN, so the CLN date filter of Vigencia "2" has nothing to
                        ' apply to. The TTACLI lines are not merged here.
                        W_Sql = "SELECT CODART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART FROM ART WHERE CODART IN (SELECT CODART FROM VI_CLI_ART WHERE CODCLI = " & DTrCli("CODCLI") & ") AND " & Quita_and(Construct(ArtIni & ":" & ArtFin, "CODART", "A", False)) & Construct(FamIni & ":" & FamFin, "FAMART", "N", False) & Cadena_Sub & Cadena_Cla
                        DTsArt = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)
                    Else
                        ' The customer's articles are read from its own CLN rows. The TTACLI
                        ' customer's CLN rows are merged in below.
                        W_Sql = "SELECT CODART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,DT1ART,IOFART,FOFART FROM CLN INNER JOIN ART ON ARTCLN = CODART WHERE CLICLN = " & DTrCli("CODCLI") & Construct(ArtIni & ":" & ArtFin, "ARTCLN", "A", False) & Construct(FamIni & ":" & FamFin, "FAMART", "N", False) & Cadena_Sub & F_Cadena_Cla & Cadena_Cla
                        DTsArt = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)

                        ' Whether any customer has a nonzero TTACLI is checked once per
                        ' Accesos_Varios. The answer is stored there as "|TTACLI=S" or
                        ' "|TTACLI=N", so later customers and later calls skip the query.
                        If InStr(Accesos_Varios, "TTACLI=") = 0 Then
                            DTsOfe = Meltavia.Datos.Sel("SELECT TOP 1 CODCLI FROM CLI WHERE ISNULL(TTACLI,0) <> 0", "", "", False, False, "", "", False)

                            If DTsOfe.Tables(0).Rows.Count > 0 Then
                                Accesos_Varios = Accesos_Varios & "|TTACLI=S"
                            End If

                            If InStr(Accesos_Varios, "TTACLI=") = 0 Then
                                Accesos_Varios = Accesos_Varios & "|TTACLI=N"
                            End If
                        End If

                        If InStr(Accesos_Varios, "TTACLI=S") > 0 Then
                            ' This query reads the CLN articles of the customer's TTACLI. Its
                            ' column list matches the query at 417 exactly, which allows the copy
                            ' below to go by column position.
                            W_Sql = "SELECT CODART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,DT1ART,IOFART,FOFART FROM CLN INNER JOIN CLI ON TTACLI = CLICLN INNER JOIN ART ON ARTCLN = CODART WHERE " & Quita_and(Construct(ArtIni & ":" & ArtFin, "ARTCLN", "A", False)) & " AND CODCLI = " & DTrCli("CODCLI") & Construct(FamIni & ":" & FamFin, "FAMART", "N", False) & Cadena_Sub & F_Cadena_Cla & Cadena_Cla
                            DTsOfe = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)

                            If DTsOfe.Tables(0).Rows.Count > 0 Then
                                For Each DTrAux In DTsOfe.Tables(0).Rows
                                    ' Only TTACLI articles the customer does not already have are
                                    ' added, so the customer's own CLN rows take precedence.
                                    If UBound(DTsArt.Tables(0).Select("CODART='" & Trim(DTrAux("CODART")) & "'")) = -1 Then
                                        DTrAux1 = DTsArt.Tables(0).NewRow
                                        ' Values are copied by column index into a new row of
                                        ' DTsArt's table. This relies on both SELECTs returning
                                        ' the same columns in the same order.
                                        For H = 0 To DTrAux.Table.Columns.Count - 1
                                            DTrAux1.Item(H) = DTrAux.Item(H)
                                        Next
                                        DTsArt.Tables(0).Rows.Add(DTrAux1)
                                    End If
                                Next
                            End If
                        End If
                    End If

                Else
                    ' The subfamily filter is applied only when at least one of SubIni or SubFin
                    ' is given.
                    If Not Nada(SubIni, False) Or Not Nada(SubFin, False) Then
                        Cadena_Sub = Construct(SubIni & ":" & SubFin, "SUBART", "A", False)
                    End If

                    W_Sql = "SELECT CODART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART FROM ART WHERE " & Quita_and(Construct(ArtIni & ":" & ArtFin, "CODART", "A", False)) & Construct(FamIni & ":" & FamFin, "FAMART", "N", False) & Cadena_Cla & Cadena_Sub
                    DTsArt = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)
                End If

                For Each DTrAux In DTsArt.Tables(0).Rows
                    With DTrAux
                        QuitarNulos(DTrAux, True, False, "")
                        If UBound(Mi_Ds.Tables(0).Select("CLIL06 = " & DTrCli("CODCLI") & " AND ART" & "L06" & "='" & .Item("CODART") & "'")) = -1 Then
                            DTrLct = Mi_Ds.Tables(0).NewRow
                            DTrLct("CLIL06") = DTrCli("CODCLI")
                            DTrLct("ARTL06") = .Item("CODART")
                            DTrLct("EANL06") = .Item("EANART")
                            DTrLct("PIVAL06") = Par("IV" & .Item("IVAART"))
                            DTrLct("DESL06") = .Item("DESART")
                            DTrLct("ENVL06") = .Item("ENVART")
                            DTrLct("FAML06") = .Item("FAMART")
                            Arr_DTr_Art = DTsSu1.Tables(0).Select("CODFAM = " & DTrLct("FAML06"))
                            If UBound(Arr_DTr_Art, 1) = -1 Then
                                DTrLct("NOMFAML06") = "*** NO EXISTE ***"
                            Else
                                DTrLct("NOMFAML06") = Arr_DTr_Art(0).Item("NOMFAM")
                            End If
                            DTrLct("TIPL06") = FicImp

                            ' Cargo is passed in the parameter position where the other calls pass
                            ' an empty string. It is then compared with "NETCLA" on the next line.
                            Precios("E", .Item("CODART"), 0, DTrCli("CODCLI"), Fecha, "", "CFC", 0, .Item("PROART"), .Item("FAMART"), CDbl(.Item("PV1ART")), .Item("PV2ART"), .Item("PV3ART"), .Item("PV4ART"), .Item("PV5ART"), .Item("PV6ART"), .Item("IVAART"), .Item("UNCART"), .Item("DT1ART"), DTrCli("TARCLI"), DTrCli("TTACLI"), Precio, Dto1, Dto2, Dto3, Fam, Vol, "", Cadena(.Item("IOFART")), Cadena(.Item("FOFART")), Fic_Tmp, IdPantalla, False, 0, Cargo, Par("WAL"))
                            ' For one company setting, an article is not listed unless Precios
                            ' reported "NETCLA" in Cargo.
                            If Cargo <> "NETCLA" And Empresa("BELDERIX") Then
                                Continue For
                            End If
                            DTrLct("PREL06") = Precio
                            DTrLct("DT1L06") = Dto1
                            DTrLct("DT2L06") = Dto2
                            DTrLct("DT3L06") = Dto3

                            Continuar = True

                            If Empresa("BELROTIX") Then ' si no tienen tarifa especial en ART, buscar en CLN los cambios de tarifa general por ART
                                ' Takes the newest FMODCLN among CLN rows for this article from
                                ' the customer or its TTACLI. A row counts if its NETCLN equals
                                ' the computed price, or if the customer has any tariff-variation
                                ' CLA line. The date is kept only if it parses as a date.
                                DTsAux = Meltavia.Datos.Sel("SELECT FMODCLN FROM CLN WHERE ARTCLN = '" & Replace(DTrLct("ARTL06") & "", "'", "''") & "' AND ( CLICLN = " & DTrLct("CLIL06") & " OR CLICLN IN (SELECT ISNULL(TTACLI,0) FROM CLI WHERE CODCLI = " & DTrLct("CLIL06") & ")) AND (NETCLN = " & Valor_Str(Precio) & "  OR (SELECT COUNT(*) FROM CLA WHERE CLICLA = " & DTrLct("CLIL06") & " AND OBSCLA LIKE 'VARIACION TARIFA') >0 ) ORDER BY FMODCLN DESC", "", "", False, False, "", "", False)
                                If DTsAux.Tables(0).Rows.Count > 0 Then
                                    If IsDate(DTsAux.Tables(0).Rows(0)("FMODCLN")) Then
                                        DTrLct("FMODCLNL06") = DTsAux.Tables(0).Rows(0)("FMODCLN")
                                    End If
                                Else
                                    ' LO unico que hay variacion modificacion, tarifa a 0
                                    DTsAux = Meltavia.Datos.Sel("SELECT NETCLN FROM CLN WHERE ARTCLN = '" & Replace(DTrLct("ARTL06") & "", "'", "''") & "' AND (CLICLN = " & DTrLct("CLIL06") & " OR CLICLN IN (SELECT TTACLI FROM CLI WHERE CODCLI = " & DTrLct("CLIL06") & ") ) ORDER BY NETCLN DESC", "", "", False, False, "", "", False)
                                    If DTsAux.Tables(0).Rows.Count > 0 Then
                                        If Valor(DTsAux.Tables(0).Rows(0)("NETCLN")) = 0 Then
                                            Precio = 0
                                            DTrLct("PREL06") = Precio
                                        End If
                                    End If
                                End If
                            End If

                            ' For the same company setting, zero-price rows are dropped for every
                            ' customer except the one code written in the condition.
                            If Empresa("BELROTIX") Then
                                If DTrLct("CLIL06") <> 2723 And Precio = 0 Then
                                    Continuar = False
                                End If
                            End If

                            If Continuar Then
                                QuitarNulos(DTrLct, True, False, "")
                                Mi_Ds.Tables(0).Rows.Add(DTrLct)
                            End If
                        End If
                    End With
                Next
            End If

            FicImp = "CLF"

            ' Family rows from CLF are added without the duplicate check. They carry only the
            ' family and the three discounts, with "-" as the article and "CLF" as both type
            ' fields.
            W_Sql = "SELECT * FROM CLF WHERE " & Quita_and(Construct(DTrCli("CODCLI"), "CLICLF", "N", False))
            DTsCti = Meltavia.Datos.Sel(W_Sql, "", "", False, False, "", "", False)

            For Each DTrAux1 In DTsCti.Tables(0).Rows
                With DTrAux1
                    DTrLct = Mi_Ds.Tables(0).NewRow
                    DTrLct("CLIL06") = DTrCli("CODCLI")
                    DTrLct("FAML06") = .Item("FAMCLF")
                    DTrLct("ARTL06") = "-"
                    DTrLct("TIPL06") = FicImp
                    DTrLct("DT1L06") = .Item("DT1CLF")
                    DTrLct("DT2L06") = .Item("DT2CLF")
                    DTrLct("DT3L06") = .Item("DT3CLF")
                    DTrLct("TIPSUBL06") = "CLF"
                    QuitarNulos(DTrLct, True, False, "")
                    Mi_Ds.Tables(0).Rows.Add(DTrLct)
                End With
            Next
        Next

        Dim Nombre_Xsd As String

        ' The schema of the result is written on every call, and WriteXmlSchema replaces any file
        ' already at this path.
        Nombre_Xsd = AppDrive & "\WSOFYS-7\L06.XSD"

        Mi_Ds.WriteXmlSchema(Nombre_Xsd)

        Dim Sincronizado As Boolean

        ' The PDF export runs only when both the report format and the PDF path are given.
        ' Ds_Comun is set to the result first, so the shared field holds this listing during the
        ' export.
        If Not Nada(Formato_rpt, False) And Not Nada(Fichero_Pdf, False) Then
            Ds_Comun = Mi_Ds
            Exportar_Listado("PDF", Formato_rpt, Fichero_Pdf, False, "", "", "", "", "", Sincronizado)
        End If

        If Exporta_Excel = "S" Then
            ' A path passed in by the caller is used as is. Otherwise the path is built from the
            ' EXPORTDIR parameter.
            If Fichero_Excel <> "" Then
                FicEx = Fichero_Excel
            Else
                Campos = Par("EXPORTDIR")
                ' "!DIR" becomes Glo_Path, and one trailing backslash is removed before the file
                ' name is added. For example, "!DIR\EXP\" with Glo_Path "D:\X" gives
                ' "D:\X\EXP\TARIFA.XLS".
                Campos = Replace(Campos, "!DIR", Glo_Path)

                If Mid(Campos, Len(Campos), 1) = "\" Then Campos = Mid(Campos, 1, Len(Campos) - 1)

                FicEx = Campos & "\TARIFA.XLS"

                ' For one company and one user, a path under AppDrive is offered in an InputBox,
                ' and whatever the user confirms becomes the export file.
                If Empresa("BELDERIX") And UCase(Glo_Usu) = "ANA" Then
                    FicEx = AppDrive & "\ANA\TARIFA.XLS"
                    FicEx = InputBox("Indique ubicacion", "UBICACIÓN", FicEx)
                End If

                ' The chosen path is written back through the ByRef parameter, so the caller
                ' learns where the file went.
                Fichero_Excel = FicEx

            End If

            ' Under this company setting, no spreadsheet is written and only a message is shown.
            If Empresa("DATOS7") Then
                MsgBox("DESACTIVADO EN DATOS 7 PARA PRUEBAS LUCIA")
            Else

                ' An existing file at the target is deleted before the export writes a new one.
                If Existe_fic(FicEx, False) Then Kill(FicEx)
                ' The header list and the column list are matched by position, so the eight names
                ' must stay in the same order in both strings.
                Exporta_A_Excel("", "Artículo,EAN,Descripción,Envase,Precio,Descuento,Fecha Mod.,Iva", FicEx, Abre_Excel, Mi_Ds, "ARTL06,EANL06,DESL06,ENVL06,PREL06,DT1L06,FMODCLNL06,PIVAL06")

            End If
        End If

        Rnormal()
        ' The table is returned even when no export was requested.
        Return Mi_Ds

    End Function

End Class
