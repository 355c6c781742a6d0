Imports System.Data
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports WinSCP
Imports System.ServiceProcess


Imports Microsoft.Graph
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Imap
Imports MimeKit.Cryptography
Imports Azure.Core

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Creates one delivery note per client from the consumption records (CMED headers with DMED
    ''' lines) dated between FecIni and FecFin, limited to the given client and cost-centre ranges.
    ''' Each client's note is identified by a reference built only from the two dates, so running
    ''' the same period again is reported and skipped for that client. Consumption is grouped by
    ''' cost centre, article and price with quantities summed. The header is saved first, then each
    ''' grouped row is saved as a line, then the document totals are recalculated. The range of note
    ''' numbers created is shown at the end.
    ''' </summary>
    Private Sub Genera_Albaran_Desde_Dmed(ByVal FecIni As String, ByVal FecFin As String, ByVal CliIni As String, ByVal CliFin As String, ByVal CcoIni As String, ByVal CcoFin As String)
        Dim DSEnca As DataSet
        Dim DSCli As DataSet
        Dim DREnca As DataRow
        Dim DRLin As DataRow
        Dim DRMed As DataRow
        Dim DRCli As DataRow
        Dim SQL As String
        Dim DSArt As DataSet
        Dim Error_Pass As Boolean
        Dim Pri_Reg As Integer = 0
        Dim Ult_Reg As Integer = 0
        Dim NreAlb As String
        Dim I As Integer


        SQL = "SELECT * FROM CLI WHERE " & Quita_and(Construct(CliIni & ":" & CliFin, "CODCLI", "N"))
        DSCli = Datos.Sel(SQL, , , False)
        For Each DRCli In DSCli.Tables(0).Rows
            ' The reference depends only on the dates, so every client gets the same value, and
            ' the duplicate check below is per client and reference.
            NreAlb = "DME" & formato(FecIni, "yyyymmdd", 0) & ":" & formato(FecFin, "yyyymmdd", 0)

            SQL = "SELECT * FROM CAC WHERE CLICAC = " & DRCli("CODCLI") & " AND NRECAC = '" & NreAlb & "'"
            If Datos.Sel(SQL).Tables(0).Rows.Count > 0 Then
                MsgBox("AVISO: Albarán del cliente " & DRCli("NOMCLI") & " referencia " & NreAlb & " ya había sido generado")
            Else
                ' Grouping by price as well as article means the same article bought at two prices
                ' gives two lines with separate summed quantities.
                SQL = "SELECT CLICCO, CCOCMED, ARTDMED, PREDMED, SUM(CANDMED) AS CANTIDAD  FROM CMED INNER JOIN DMED ON NUMCMED = NUMDMED" _
                        & " INNER JOIN CCO ON CCOCMED = CODCCO WHERE " & Quita_and(Construct(FecIni & ":" & FecFin, "FECCMED", "F")) _
                        & Construct(CStr(DRCli("CODCLI")), "CLICCO", "N") _
                        & Construct(CcoIni & ":" & CcoFin, "CCOCMED", "A") & " GROUP BY CLICCO, CCOCMED, ARTDMED, PREDMED"
                DSEnca = Datos.Sel(SQL)
                ' A client with no consumption in the period gets no header and uses no number
                ' from Contador_Acu.
                If DSEnca.Tables(0).Rows.Count = 0 Then

                    Continue For
                End If
                DREnca = Datos.New_row("CAC")
                DREnca("DOCCAC") = "ALB"
                DREnca("TIPCAC") = "0"
                DREnca("NUMCAC") = Contador_Acu(Error_Pass)
                ' Pri_Reg keeps the first number created and Ult_Reg the latest, so with three
                ' notes numbered 120, 121 and 122 the final message reads 120 al 122.
                If Pri_Reg = 0 Then Pri_Reg = DREnca("NUMCAC")
                Ult_Reg = DREnca("NUMCAC")
                ' The query is filtered to this single client, so the first row's client equals
                ' the current one.
                DREnca("CLICAC") = DSEnca.Tables(0).Rows(0).Item("CLICCO")
                DREnca("FPACAC") = DRCli("FPACLI")
                DREnca("AGECAC") = DRCli("AGECLI")
                DREnca("DCOCAC") = DRCli("DCOCLI")
                DREnca("DPPCAC") = DRCli("DPPCLI")
                DREnca("DESCAC") = DRCli("DESCLI")
                DREnca("IVACAC") = DRCli("IVACLI")
                DREnca("REQCAC") = DRCli("REQCLI")
                DREnca("DIECAC") = DRCli("DIXCLI")
                DREnca("ESTCAC") = "P"
                ' The note is dated at the end of the period, not at the moment it is generated.
                DREnca("FECCAC") = FecFin
                DREnca("HORCAC") = Hora()
                DREnca("NRECAC") = NreAlb
                DREnca("EMPCAC") = Glo_Usu
                QuitarNulos(DREnca, True)
                Graba("CAC", DREnca, "A")

                I = 0
                For Each DRMed In DSEnca.Tables(0).Rows
                    ' Line numbers step by 10, giving 10, 20, 30 for three grouped rows.
                    I = I + 10
                    DRLin = Datos.New_row("DAC")
                    DRLin("DOCDAC") = DREnca("DOCCAC")
                    DRLin("TIPDAC") = DREnca("TIPCAC")
                    DRLin("CDCDAC") = DREnca("NUMCAC")
                    DRLin("LINDAC") = I
                    DRLin("CODDAC") = "-"
                    DRLin("CANDAC") = DRMed.Item("CANTIDAD")
                    DRLin("CCODAC") = DRMed.Item("CCOCMED")
                    DRLin("ALMDAC") = Par("WAL")
                    ' The article code is the description by default and stays so when Get_Art
                    ' reports an error.
                    DRLin("DESDAC") = Cadena(DRMed.Item("ARTDMED"))
                    DSArt = Datos.Get_Art(Error_Pass, DRMed.Item("ARTDMED"))
                    If Error_Pass = False Then
                        ' Mid starts at position 1, so the code, a space and the article
                        ' description are cut to their first 65 characters.
                        DRLin("DESDAC") = Mid(DRLin("DESDAC") + " " & DSArt.Tables(0).Rows(0).Item("DESART"), 1, 65)  'Da error si ye Nulo
                    End If

                    DRLin("PREDAC") = DRMed.Item("PREDMED")  '' Precio del articulo
                    ' The total is calculated only after quantity and price are set on the line.
                    DRLin("TOTDAC") = Total_Linea(DRLin, "DAC", 2)
                    QuitarNulos(DRLin, True)
                    Graba("DAC", DRLin, "A")
                Next
                ' Totals are recalculated only after every line has been saved.
                Actualiza_Totales_Doc("E", DREnca("DOCCAC"), DREnca("TIPCAC"), DREnca("NUMCAC"), -1, No_Hagas_Activated, True)
            End If
        Next
        ' If no note was created, both numbers stay 0.
        MsgBox("Albaranes generados " & Pri_Reg & " al " & Ult_Reg)


    End Sub


End Class
