' Turns unbilled ALB document lines within a date, client and machine range into supplier invoices
' (DOCCFP 'FAC', TIPCFP '0'), one per client, and cuts quantities by a whole-number percentage the
' user types. A single grouped query, sorted by client, drives a control break. At each new client
' the open invoice is closed with service total lines and a totals update, the client is copied
' into PRO, a CFP header is written, the LC4ART 0.30, 0.35 and 0.4 lines go in first, and then
' each main-query row adds its own line. The DFP insert trigger stays disabled until Finally. At
' the end the source documents are marked FACTURADO and advances are offset against the invoices
' just numbered.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.PointOfService
Imports MailKit
Imports Microsoft.Graph
Imports Microsoft.Graph.Models
Imports [Select].Pdf
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Management
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text.RegularExpressions
Imports WinSCP
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Genera_Cfp_Velleza(ByVal FecIni As String, ByVal FecFin As String, ByVal FecFra As String, ByVal CliIni As String, ByVal CliFin As String, ByVal MaqIni As String, ByVal MaqFin As String)
        Dim Dato_Alb As Data.DataSet
        Dim Dato_Cli As Data.DataSet
        Dim Dato_Elem As Data.DataSet
        Dim Dato_Pro As Data.DataSet
        Dim Dato_Art As Data.DataSet
        Dim Reg_alb As Data.DataRow
        Dim Reg_Cfp As Data.DataRow = Nothing
        Dim Reg_Dfp As Data.DataRow
        Dim Reg_Pro As Data.DataRow
        Dim Reg_Elem As Data.DataRow
        Dim reg_art As Data.DataRow
        Dim Sql As String
        Dim Cli_Act As Integer
        Dim Cli_Ant As Integer
        Dim Fac_Desc As Double
        Dim Fij_Desc As Double
        Dim Ok As Boolean
        Dim Numf As String
        Dim Condi As String
        Dim Sql0 As String
        Dim NumFac As Integer
        Dim PrimerFra As Integer
        Dim UltimaFra As Integer
        Dim Porcentaje As Double

        ' Rarena is paired with Rnormal, which runs on each early exit and once after the Try
        ' block.
        Rarena()

        ' An empty or blank answer (including Cancel) ends the run before anything is written.
        Dim Texto_Por As String = InputBox("Indique porcentaje de descuento:", "DESCUENTO", 0)
        If Trim(Texto_Por) = "" Then
            Rnormal()
            Exit Sub
        End If
        ' The typed text is converted implicitly to Double here.
        Porcentaje = Texto_Por

        ' Only whole numbers work, because the queries append ".00/100" to the value. For example,
        ' 10 becomes "10.00/100", but 7.5 would become the invalid "7.5.00/100".
        If Porcentaje <> Int(Porcentaje) Then
            MsgBox("AVISO: NO ADMITE DECIMALES EN EL PORCENTAJE")
            Rnormal()
            Exit Sub
        End If

        ' A nonzero discount needs an explicit Yes, and No is the default button; zero skips the
        ' question.
        If Porcentaje <> 0 Then
            If MsgBoxResult.Yes <> MsgBox("AVISO: Ha tecleado un porcentaje de descuento de " & Porcentaje & "% ¿Desea continuar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                Rnormal()
                Exit Sub
            End If
        End If

        ' Base filter shared by every query below: rows where A_PORVEI or A_FIJVEI is set,
        ' A_GFACLI is not 'N', and NRECAC is not 'STOCK-INI'.
        Sql0 = "(A_PORVEI <> 0 OR A_FIJVEI <> 0) AND A_GFACLI <> 'N' AND NRECAC <> 'STOCK-INI'"

        NumFac = 0
        PrimerFra = 0
        UltimaFra = 0

        ' Free text for TXTCFP on each header: the two range dates joined by a colon in dd/mm/yy
        ' form.
        Numf = Comun_Publico.formato(FecIni, "dd/mm/yy") & ":" & Comun_Publico.formato(FecFin, "dd/mm/yy")
        Condi = ""
        ' Each Construct fragment is appended right after Sql0, and no separator is added in this
        ' method.
        Condi = Condi & Comun_Publico.Construct(FecIni & ":" & FecFin, "FECCAC", "F")
        ' Excludes documents already marked FACTURADO by the update near the end, so running the
        ' same range again does not bill them twice.
        Condi = Condi & Comun_Publico.Construct("<>FACTURADO", "NRECAC", "A")
        Condi = Condi & Comun_Publico.Construct(MaqIni & ":" & MaqFin, "SRECAC", "A")
        Condi = Condi & Comun_Publico.Construct(CliIni & ":" & CliFin, "CODCLI", "N")
        ' The trigger is disabled before the Try, so the Finally that re-enables it only covers
        ' failures after this statement.
        Datos.Sql("ALTER TABLE DFP DISABLE TRIGGER TR_DFP_INS")
        Try

        ' Cli_Ant = 0 means no invoice is open yet. Fac_Desc and Fij_Desc hold the open invoice's
        ' discount values for the closing calls.
        Cli_Ant = 0
        Fac_Desc = 0
        Fij_Desc = 0
        ' Main query for LC4ART 0 or 0.15 (null counts as 0), grouped per client, vehicle,
        ' discount pair and article. CAN is the sold quantity reduced and rounded: with 10% and a
        ' summed A_VENDAC of 57, CAN = ROUND(57*0.90,0) = 51. The ORDER BY on CLICAC is what makes
        ' the client break below work.
        Sql = "SELECT CLICAC AS CLI, MATVEI, A_PORVEI, A_FIJVEI, CODDAC AS COD, ROUND(SUM(A_VENDAC)*(1.00-" & Porcentaje & ".00/100),0) AS CAN, SUM(TOTDAC) AS TOT FROM VI_CAC_DAC INNER JOIN VEI ON SRECAC = MATVEI INNER JOIN VI_A_TABACO ON CODDAC = VI_A_TABACO.CODART INNER JOIN CLI ON CLICAC = CODCLI INNER JOIN ART ON CODDAC = ART.CODART WHERE " & Sql0 & Condi & " AND ISNULL(LC4ART,0) IN (0, 0.15) GROUP BY CLICAC, MATVEI, A_PORVEI, A_FIJVEI, CODDAC ORDER BY CLICAC, MATVEI, CODDAC"
        Dato_Alb = Datos.Sel(Sql)
        For Each Reg_alb In Dato_Alb.Tables(0).Rows
            ' Groups whose reduced quantity rounds to 0 produce no line and cannot open an
            ' invoice.
            If Reg_alb("CAN") <> 0 Then
                Cli_Act = Reg_alb("CLI")

                ' Control break: a change of client closes the previous invoice and opens a new
                ' one.
                If Cli_Ant <> Cli_Act Then
                    If Cli_Ant <> 0 Then
                        ' Four closing passes with rate/code pairs 0.15/5, 0.4/6, 0.35/7 and
                        ' 0.3/8, using the discounts saved from the previous client. They run
                        ' before Actualiza_Totales_Doc so the totals pass comes after every line
                        ' of the invoice exists.
                        Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.15, 5)
                        Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.4, 6)
                        Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.35, 7)
                        Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.3, 8)
                        Actualiza_Totales_Doc("R", Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, -1, False, True)
                    End If
                    ' When Get_Pro sets Ok, a new PRO row is built from defaults. Otherwise the
                    ' first row Get_Pro returned is reused and only its name, CIF and address
                    ' fields are refreshed from CLI.
                    Dato_Pro = Datos.Get_Pro(Ok, Cli_Act, "*")
                    If Ok Then
                        Reg_Pro = Datos.New_row("PRO")
                        Reg_Pro = Version7.Valores_Defecto_Fic(Reg_Pro)
                        Reg_Pro("CODPRO") = Cli_Act
                        Dato_Cli = Datos.Get_Cli(Ok, Reg_alb("CLI"), "*")
                        Reg_Pro("NOMPRO") = Dato_Cli.Tables(0).Rows(0).Item("NOMCLI")
                        Reg_Pro("RZSPRO") = Dato_Cli.Tables(0).Rows(0).Item("RZSCLI")
                        Reg_Pro("CIFPRO") = Dato_Cli.Tables(0).Rows(0).Item("CIFCLI")
                        Reg_Pro("DIRPRO") = Dato_Cli.Tables(0).Rows(0).Item("DIRCLI")
                        Reg_Pro("CPOPRO") = Dato_Cli.Tables(0).Rows(0).Item("CPOCLI")
                        Reg_Pro("POBPRO") = Dato_Cli.Tables(0).Rows(0).Item("POBCLI")
                        Reg_Pro("PROPRO") = Dato_Cli.Tables(0).Rows(0).Item("PROCLI")
                        Reg_Pro("FPAPRO") = 22
                        ' The account is "41." followed by the client code minus 300000, so client
                        ' 300123 gives "41.123" before Puntet formats it.
                        Reg_Pro("CUEPRO") = Comun_Publico.Puntet("41." & Cli_Act - 300000)
                        Reg_Pro("CCOPRO") = "6211000000"
                        Reg_Pro("FACAPRO") = "S"
                        ' A record is created through Crea_Mae for the new account, with the
                        ' company name and CIF.
                        Datos.Crea_Mae(Reg_Pro("CUEPRO"), Reg_Pro("RZSPRO"), Reg_Pro("CIFPRO"), "")
                    Else
                        Dato_Cli = Datos.Get_Cli(Ok, Reg_alb("CLI"), "*")
                        Reg_Pro = Dato_Pro.Tables(0).Rows(0)
                        Reg_Pro("NOMPRO") = Dato_Cli.Tables(0).Rows(0).Item("NOMCLI")
                        Reg_Pro("RZSPRO") = Dato_Cli.Tables(0).Rows(0).Item("RZSCLI")
                        Reg_Pro("CIFPRO") = Dato_Cli.Tables(0).Rows(0).Item("CIFCLI")
                        Reg_Pro("DIRPRO") = Dato_Cli.Tables(0).Rows(0).Item("DIRCLI")
                        Reg_Pro("CPOPRO") = Dato_Cli.Tables(0).Rows(0).Item("CPOCLI")
                        Reg_Pro("POBPRO") = Dato_Cli.Tables(0).Rows(0).Item("POBCLI")
                        Reg_Pro("PROPRO") = Dato_Cli.Tables(0).Rows(0).Item("PROCLI")
                    End If

                    Version7.QuitarNulos(Reg_Pro, True, False)
                    ' The supplier row is saved on both paths before the header that references it
                    ' through PROCFP.
                    Datos.Graba("PRO", Reg_Pro, "")

                    Reg_Cfp = Datos.New_row("CFP")
                    Reg_Cfp("DOCCFP") = "FAC"
                    Reg_Cfp("TIPCFP") = "0"
                    ' The invoice number comes from counter "G" via Contador_Acu; PrimerFra and
                    ' UltimaFra below are taken from these numbers.
                    Reg_Cfp("NUMCFP") = Comun_Publico.Contador_Acu(Ok, "", "G", 4)
                    Reg_Cfp("SIISNCFP") = "N"
                    Reg_Cfp("PROCFP") = Cli_Act
                    Reg_Cfp("FECCFP") = FecFra
                    Reg_Cfp("HORCFP") = Comun_Publico.Hora
                    Reg_Cfp("EMPCFP") = Glo_Usu
                    Reg_Cfp("AGECFP") = 1
                    ' Falls back to payment code 22 when Nada reports the supplier's FPAPRO as
                    ' empty.
                    If Comun_Publico.Nada(Reg_Pro("FPAPRO"), True) Then
                        Reg_Cfp("FPACFP") = 22
                    Else
                        Reg_Cfp("FPACFP") = Reg_Pro("FPAPRO")
                    End If
                    Reg_Cfp("DIECFP") = 1
                    Reg_Cfp("IVACFP") = "I"
                    Reg_Cfp("REQCFP") = "N"
                    Reg_Cfp("ESTCFP") = "P"
                    ' The header takes its vehicle from the client's first main-query row only,
                    ' even if later rows for that client have other MATVEI values.
                    Reg_Cfp("NRECFP") = Reg_alb("MATVEI")
                    Reg_Cfp("TXTCFP") = Numf
                    ' SRECFP depends on the supplier and invoice date, so both must be set before
                    ' this call.
                    Reg_Cfp("SRECFP") = Version7.Factura_Recibida_Automatica(Reg_Cfp("PROCFP"), Reg_Cfp("FECCFP"))

                    Version7.QuitarNulos(Reg_Cfp, True, False)
                    Datos.Graba("CFP", Reg_Cfp, "A")
                    ' NumFac counts headers for the final message; PrimerFra keeps the first
                    ' number and UltimaFra the latest.
                    NumFac += 1
                    If PrimerFra = 0 Then
                        PrimerFra = Reg_Cfp("NUMCFP")
                    End If
                    UltimaFra = Reg_Cfp("NUMCFP")

                    'Insertamos SERVICIO PAGO BILLETES (30)
                    Sql = "SELECT CLICAC AS CLI, MATVEI, A_PORVEI, A_FIJVEI, CODDAC AS COD, ROUND(SUM(A_VENDAC)*(1.00-" & Porcentaje & ".00/100),0) AS CAN, SUM(TOTDAC) AS TOT FROM VI_CAC_DAC INNER JOIN VEI ON SRECAC = MATVEI INNER JOIN VI_A_TABACO ON CODDAC = VI_A_TABACO.CODART INNER JOIN CLI ON CLICAC = CODCLI INNER JOIN ART ON CODDAC = ART.CODART WHERE " & Sql0 & Condi & " AND ( ISNULL(LC4ART,0) = 0.30 ) AND CLICAC = " & reg_alb("CLI") & " GROUP BY CLICAC, MATVEI, A_PORVEI, A_FIJVEI, CODDAC ORDER BY CLICAC, MATVEI, CODDAC"
                    Dato_Art = Datos.Sel(Sql)
                    For Each reg_art In Dato_Art.Tables(0).Rows
                        Reg_Dfp = Datos.New_row("DFP")
                        Reg_Dfp("DOCDFP") = Reg_Cfp("DOCCFP")
                        Reg_Dfp("TIPDFP") = Reg_Cfp("TIPCFP")
                        Reg_Dfp("CDPDFP") = Reg_Cfp("NUMCFP")
                        ' Line numbers go up in steps of 10 above the value Max_Campo returns for
                        ' this invoice's lines, so the order of inserts sets the order of lines.
                        Reg_Dfp("LINDFP") = 10 + Datos.Max_Campo("DFP", "LINDFP", "DOCDFP = 'FAC' AND TIPDFP = '0' AND CDPDFP = " & Reg_Cfp("NUMCFP"))
                        Reg_Dfp("CODDFP") = reg_art("COD")
                        Reg_Dfp("ALMDFP") = 0
                        ' The description is read from the first row Get_Art returns for the
                        ' article.
                        Reg_Dfp("DESDFP") = Datos.Get_Art(Ok, reg_art("COD"), "*").Tables(0).Rows(0)("DESART")
                        Reg_Dfp("CANDFP") = reg_art("CAN")
                        Version7.QuitarNulos(Reg_Dfp, True, False)
                        Datos.Graba("DFP", Reg_Dfp, "A")
                    Next

                    'Insertamos SERVICIO MAQUINA (35)
                    Sql = "SELECT CLICAC AS CLI, MATVEI, A_PORVEI, A_FIJVEI, CODDAC AS COD, ROUND(SUM(A_VENDAC)*(1.00-" & Porcentaje & ".00/100),0) AS CAN, SUM(TOTDAC) AS TOT FROM VI_CAC_DAC INNER JOIN VEI ON SRECAC = MATVEI INNER JOIN VI_A_TABACO ON CODDAC = VI_A_TABACO.CODART INNER JOIN CLI ON CLICAC = CODCLI INNER JOIN ART ON CODDAC = ART.CODART WHERE " & Sql0 & Condi & " AND ( ISNULL(LC4ART,0) = 0.35 ) AND CLICAC = " & reg_alb("CLI") & " GROUP BY CLICAC, MATVEI, A_PORVEI, A_FIJVEI, CODDAC ORDER BY CLICAC, MATVEI, CODDAC"
                    Dato_Art = Datos.Sel(Sql)
                    For Each reg_art In Dato_Art.Tables(0).Rows
                        Reg_Dfp = Datos.New_row("DFP")
                        Reg_Dfp("DOCDFP") = Reg_Cfp("DOCCFP")
                        Reg_Dfp("TIPDFP") = Reg_Cfp("TIPCFP")
                        Reg_Dfp("CDPDFP") = Reg_Cfp("NUMCFP")
                        Reg_Dfp("LINDFP") = 10 + Datos.Max_Campo("DFP", "LINDFP", "DOCDFP = 'FAC' AND TIPDFP = '0' AND CDPDFP = " & Reg_Cfp("NUMCFP"))
                        Reg_Dfp("CODDFP") = reg_art("COD")
                        Reg_Dfp("ALMDFP") = 0
                        Reg_Dfp("DESDFP") = Datos.Get_Art(Ok, reg_art("COD"), "*").Tables(0).Rows(0)("DESART")
                        Reg_Dfp("CANDFP") = reg_art("CAN")
                        Version7.QuitarNulos(Reg_Dfp, True, False)
                        Datos.Graba("DFP", Reg_Dfp, "A")
                    Next
                    'Insertamos SERVICIO CAJA (40)
                    Sql = "SELECT CLICAC AS CLI, MATVEI, A_PORVEI, A_FIJVEI, CODDAC AS COD, ROUND(SUM(A_VENDAC)*(1.00-" & Porcentaje & ".00/100),0) AS CAN, SUM(TOTDAC) AS TOT FROM VI_CAC_DAC INNER JOIN VEI ON SRECAC = MATVEI INNER JOIN VI_A_TABACO ON CODDAC = VI_A_TABACO.CODART INNER JOIN CLI ON CLICAC = CODCLI INNER JOIN ART ON CODDAC = ART.CODART WHERE " & Sql0 & Condi & " AND ( ISNULL(LC4ART,0) = 0.4 ) AND CLICAC = " & reg_alb("CLI") & " GROUP BY CLICAC, MATVEI, A_PORVEI, A_FIJVEI, CODDAC ORDER BY CLICAC, MATVEI, CODDAC"
                    Dato_Art = Datos.Sel(Sql)
                    For Each reg_art In Dato_Art.Tables(0).Rows
                        Reg_Dfp = Datos.New_row("DFP")
                        Reg_Dfp("DOCDFP") = Reg_Cfp("DOCCFP")
                        Reg_Dfp("TIPDFP") = Reg_Cfp("TIPCFP")
                        Reg_Dfp("CDPDFP") = Reg_Cfp("NUMCFP")
                        Reg_Dfp("LINDFP") = 10 + Datos.Max_Campo("DFP", "LINDFP", "DOCDFP = 'FAC' AND TIPDFP = '0' AND CDPDFP = " & Reg_Cfp("NUMCFP"))
                        Reg_Dfp("CODDFP") = reg_art("COD")
                        Reg_Dfp("ALMDFP") = 0
                        Reg_Dfp("DESDFP") = Datos.Get_Art(Ok, reg_art("COD"), "*").Tables(0).Rows(0)("DESART")
                        Reg_Dfp("CANDFP") = reg_art("CAN")
                        Version7.QuitarNulos(Reg_Dfp, True, False)
                        Datos.Graba("DFP", Reg_Dfp, "A")
                    Next
                    ' The discount pair is taken from the client's first row and is used when this
                    ' invoice is closed, even if later rows carry other A_PORVEI or A_FIJVEI
                    ' values.
                    Cli_Ant = Cli_Act
                    Fac_Desc = reg_alb("A_PORVEI")
                    Fij_Desc = reg_alb("A_FIJVEI")
                End If
                ' Every main-query row with a nonzero CAN adds a line, including the row that just
                ' opened the invoice.
                Reg_Dfp = Datos.New_row("DFP")
                Reg_Dfp("DOCDFP") = Reg_Cfp("DOCCFP")
                Reg_Dfp("TIPDFP") = Reg_Cfp("TIPCFP")
                Reg_Dfp("CDPDFP") = Reg_Cfp("NUMCFP")
                Reg_Dfp("LINDFP") = 10 + Datos.Max_Campo("DFP", "LINDFP", "DOCDFP = 'FAC' AND TIPDFP = '0' AND CDPDFP = " & Reg_Cfp("NUMCFP"))
                Reg_Dfp("CODDFP") = reg_alb("COD")
                Reg_Dfp("ALMDFP") = 0
                Reg_Dfp("DESDFP") = Datos.Get_Art(Ok, reg_alb("COD"), "*").Tables(0).Rows(0)("DESART")
                Reg_Dfp("CANDFP") = reg_alb("CAN")
                Version7.QuitarNulos(Reg_Dfp, True, False)
                Datos.Graba("DFP", Reg_Dfp, "A")
            End If
        Next
        ' The loop only closes an invoice when the next client begins, so the last open invoice is
        ' closed here in the same order.
        If Cli_Ant <> 0 Then
            Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.15, 5)
            Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.4, 6)
            Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.35, 7)
            Crea_Total_Servicios_Velleza(Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, Fij_Desc, Fac_Desc, 0.3, 8)
            Actualiza_Totales_Doc("R", Reg_Cfp!DOCCFP, Reg_Cfp!TIPCFP, Reg_Cfp!NUMCFP, -1, False, True)
        End If

        ' Deshabilita_Tri_Res with "#001#" brackets the status updates, set to True before and
        ' False after.
        Deshabilita_Tri_Res("#001#", True)
        ' This selection has no ART join and no LC4ART or quantity filter. It marks every document
        ' matching Sql0 and Condi, including those whose groups were skipped or whose LC4ART
        ' values were not queried.
        Dato_Alb = Datos.Sel("SELECT DISTINCT NUMCAC FROM VI_CAC_DAC INNER JOIN VEI ON SRECAC = MATVEI INNER JOIN VI_A_TABACO ON CODDAC = CODART INNER JOIN CLI ON CLICAC = CODCLI WHERE " & Sql0 & Condi)
        For Each Reg_Elem In Dato_Alb.Tables(0).Rows
            Datos.Sql("UPDATE CAC SET NRECAC = 'FACTURADO' WHERE DOCCAC = 'ALB' AND TIPCAC = '0' AND NUMCAC = " & Reg_Elem(0))
        Next
        Deshabilita_Tri_Res("#001#", False)

        ' The new invoices are reselected by number range PrimerFra to UltimaFra. If none were
        ' created, both values are 0.
        Dato_Elem = Datos.Sel("SELECT DOCCFP,TIPCFP,NUMCFP,PROCFP,FECCFP,SRECFP,TOTCFP FROM CFP WHERE DOCCFP = 'FAC' AND TIPCFP = '0' " & Comun_Publico.Construct(PrimerFra & ":" & UltimaFra, "NUMCFP", "N"))
        For Each Reg_Elem In Dato_Elem.Tables(0).Rows
            ' Advances are offset against each invoice with mode "1", using the invoice date and
            ' the end of the requested period.
            Compensa_Anticipos_Pro(Reg_Elem!DOCCFP, Reg_Elem!TIPCFP, Reg_Elem!NUMCFP, "1", Reg_Elem!FECCFP, FecFin)
        Next

        Finally
            ' Restores the DFP insert trigger whether or not the block above threw.
            Datos.Sql("ALTER TABLE DFP ENABLE TRIGGER TR_DFP_INS")
        End Try

        Rnormal()
        ' The count covers only headers written in this run.
        If NumFac = 0 Then
            MsgBox("NO SE GENERÓ NINGUNA FACTURA")
        Else
            MsgBox("Han sido generadas " & NumFac & " facturas de proveedor")
        End If
    End Sub

End Class
