' Converts customer documents between type '1' and type '0' and moves single lines between them,
' working directly on the database through Datos. Each routine selects header rows (CAC for
' albaranes, CPC for pedidos, CFC for facturas) and creates or reuses a header of the other type.
' It then re-points the detail lines (DAC, DPC, DFC) from the old header's keys to the new one and
' calls Actualiza_Totales_Doc on both headers. The whole-document conversions then close the
' source header. Linea_Sql turns the line argument into invariant numeric text before it is placed
' in SQL.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports System.Drawing.Printing
Imports Microsoft.Graph
Imports Microsoft.Graph.Models

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns each pending type '1' albarán that matches the optional date and document filters into
    ''' a new type '0' albarán, moves its lines across and closes the original.
    ''' </summary>
    Private Sub Cambia_Tipo_Albaran_Cliente_10(Fecha As String, Doc As String, Tip As String, Num As String)
        Dim Ds As DataSet
        Dim Ds_Cli As DataSet
        Dim Dr_Nuevo, Dr As DataRow
        Dim Sql As String
        Dim Filtr As String
        Dim i As Integer
        Dim Contador As Integer
        Dim Error_Numeracion As Boolean
        Contador = 0
        Filtr = ""
        If Nada(Fecha, False) = False Then
            Filtr = Filtr & Construct(Fecha, "FECCAC", "F")
        End If
        If Nada(Doc, False) = False Or Nada(Tip, False) = False Or Nada(Num, False) = False Then
            Filtr = Filtr & Construct(Doc, "DOCCAC", "A") & Construct(Tip, "TIPCAC", "A") & Construct(Num, "NUMCAC", "N")
        End If
        ' Only pending ('P') type '1' headers are picked, so a header closed by an earlier run is
        ' not converted again.
        Sql = "SELECT * FROM CAC WHERE ESTCAC = 'P' AND TIPCAC = '1' " & Filtr
        Ds = Datos.Sel(Sql)
        For Each Dr In Ds.Tables(0).Rows
            Contador = Contador + 1
            Dr_Nuevo = Datos.New_row("CAC")
            ' The copy goes by column index, so it relies on New_row("CAC") having the same column
            ' order as the selected row; the next lines then overwrite type, number, IVA and
            ' surcharge.
            For i = 0 To Dr_Nuevo.Table.Columns.Count - 1
                Dr_Nuevo(i) = Dr(i)
            Next
            Dr_Nuevo("TIPCAC") = "0"
            ' Each converted albarán takes a fresh number from accumulator 2.
            Dr_Nuevo("NUMCAC") = Contador_Acu(Error_Numeracion, "", "G", 2)
            Ds_Cli = Datos.Get_Cli(Error_Numeracion, Dr("CLICAC"))
            ' IVA and surcharge come from the customer's current record rather than the old
            ' header; a customer with no row makes Rows(0) throw after numbering but before
            ' anything is saved.
            Dr_Nuevo("IVACAC") = Ds_Cli.Tables(0).Rows(0)("IVACLI")
            Dr_Nuevo("REQCAC") = Ds_Cli.Tables(0).Rows(0)("REQCLI")
            Datos.Graba("CAC", Dr_Nuevo, "A")
            ' The new header is saved before its lines are moved. The WHERE still uses the old
            ' type and number, which stay unchanged until the final UPDATE.
            Sql = "UPDATE DAC SET TIPDAC = '0', CDCDAC = " & Dr_Nuevo("NUMCAC") & " WHERE DOCDAC = '" & Texto_Sql(Dr("DOCCAC")) & "' AND TIPDAC = '" & Texto_Sql(Dr("TIPCAC")) & "' AND CDCDAC = " & Dr("NUMCAC")
            Datos.Sql(Sql)
            ' Totals are recalculated for both headers only after the lines have moved, so each
            ' calculation sees its final set of lines.
            Actualiza_Totales_Doc("E", Dr("DOCCAC"), Dr("TIPCAC"), Dr("NUMCAC"), -1, No_Hagas_Activated)
            Actualiza_Totales_Doc("E", Dr_Nuevo("DOCCAC"), Dr_Nuevo("TIPCAC"), Dr_Nuevo("NUMCAC"), -1, No_Hagas_Activated)
            ' The source header is closed last because the DAC update and both total calls match
            ' on its old keys. 'X' takes it out of later selections, and NRECAC keeps the number
            ' of the albarán it became.
            Sql = "UPDATE CAC SET TXTCAC = 'PASADO', NRECAC = '" & Texto_Sql(Dr_Nuevo("NUMCAC")) & "', ESTCAC = 'X' WHERE DOCCAC = '" & Texto_Sql(Dr("DOCCAC")) & "' AND TIPCAC = '" & Texto_Sql(Dr("TIPCAC")) & "' AND NUMCAC = " & Dr("NUMCAC")
            Datos.Sql(Sql)
        Next
        ' The count is reported only when not running as a scheduled task.
        If Ejecutando_Tarea = False Then MsgBox("Se ha convertido " & Contador & " albaranes")
    End Sub
    ''' <summary>
    ''' Works like the albarán conversion, but on pedidos (CPC and DPC) and numbered from
    ''' accumulator 1.
    ''' </summary>
    Private Sub Cambia_Tipo_Pedido_Cliente_10(Fecha As String, Doc As String, Tip As String, Num As String)
        Dim Ds As DataSet
        Dim Ds_Cli As DataSet
        Dim Dr_Nuevo, Dr As DataRow
        Dim Sql As String
        Dim Filtr As String
        Dim i As Integer
        Dim Contador As Integer
        Dim Error_Numeracion As Boolean
        Contador = 0
        Filtr = ""
        If Nada(Fecha, False) = False Then
            Filtr = Filtr & Construct(Fecha, "FECCPC", "F")
        End If
        If Nada(Doc, False) = False Or Nada(Tip, False) = False Or Nada(Num, False) = False Then
            Filtr = Filtr & Construct(Doc, "DOCCPC", "A") & Construct(Tip, "TIPCPC", "A") & Construct(Num, "NUMCPC", "N")
        End If
        Sql = "SELECT * FROM CPC WHERE ESTCPC = 'P' AND TIPCPC = '1' " & Filtr
        Ds = Datos.Sel(Sql)
        For Each Dr In Ds.Tables(0).Rows
            Contador = Contador + 1
            Dr_Nuevo = Datos.New_row("CPC")
            For i = 0 To Dr_Nuevo.Table.Columns.Count - 1
                Dr_Nuevo(i) = Dr(i)
            Next
            Dr_Nuevo("TIPCPC") = "0"
            Dr_Nuevo("NUMCPC") = Contador_Acu(Error_Numeracion, "", "G", 1)
            Ds_Cli = Datos.Get_Cli(Error_Numeracion, Dr("CLICPC"))
            Dr_Nuevo("IVACPC") = Ds_Cli.Tables(0).Rows(0)("IVACLI")
            Dr_Nuevo("REQCPC") = Ds_Cli.Tables(0).Rows(0)("REQCLI")
            Datos.Graba("CPC", Dr_Nuevo, "A")
            Sql = "UPDATE DPC SET TIPDPC = '0', CDCDPC = " & Dr_Nuevo("NUMCPC") & " WHERE DOCDPC = '" & Texto_Sql(Dr("DOCCPC")) & "' AND TIPDPC = '" & Texto_Sql(Dr("TIPCPC")) & "' AND CDCDPC = " & Dr("NUMCPC")
            Datos.Sql(Sql)
            Actualiza_Totales_Doc("E", Dr("DOCCPC"), Dr("TIPCPC"), Dr("NUMCPC"), -1, No_Hagas_Activated)
            Actualiza_Totales_Doc("E", Dr_Nuevo("DOCCPC"), Dr_Nuevo("TIPCPC"), Dr_Nuevo("NUMCPC"), -1, No_Hagas_Activated)
            Sql = "UPDATE CPC SET TXTCPC = 'PASADO', NRECPC = '" & Texto_Sql(Dr_Nuevo("NUMCPC")) & "', ESTCPC = 'X' WHERE DOCCPC = '" & Texto_Sql(Dr("DOCCPC")) & "' AND TIPCPC = '" & Texto_Sql(Dr("TIPCPC")) & "' AND NUMCPC = " & Dr("NUMCPC")
            Datos.Sql(Sql)
        Next
        ' Contador counts every header selected, because each one is converted.
        If Ejecutando_Tarea = False Then MsgBox("Se ha convertido " & Contador & " PEDIDOes")
    End Sub
    ''' <summary>
    ''' Moves one line, Lin, from each matching open type '0' factura into a type '1' factura of the
    ''' same customer, creating that factura when none exists.
    ''' </summary>
    Private Sub Cambia_Tipo_Linea_Factura_Cliente_01(Doc As String, Tip As String, Num As String, Lin As String)
        Dim Ds As DataSet
        Dim Ds_Cli As DataSet
        Dim Dr_Nuevo, Dr As DataRow
        Dim Sql As String
        Dim Filtr As String
        Dim i As Integer
        Dim Contador As Integer
        Dim Error_Numeracion As Boolean
        Contador = 0
        Filtr = ""
        If Nada(Doc, False) = False Or Nada(Tip, False) = False Or Nada(Num, False) = False Then
            Filtr = Filtr & Construct(Doc, "DOCCFC", "A") & Construct(Tip, "TIPCFC", "A") & Construct(Num, "NUMCFC", "N")
        End If
        ' Nothing runs when the arguments build no filter, so an empty call never selects every
        ' factura.
        If Filtr <> "" Then
            Sql = "SELECT * FROM CFC WHERE ESTCFC <> 'X' AND TIPCFC = '0' " & Filtr
            Ds = Datos.Sel(Sql)
            For Each Dr In Ds.Tables(0).Rows
                Contador = Contador + 1
                ' The reuse lookup matches on the Doc argument and the customer. The first type
                ' '1' factura found is used, whatever its state.
                Sql = "SELECT * FROM CFC WHERE DOCCFC = '" & Replace(Doc, "'", "''") & "' AND TIPCFC = '1' AND CLICFC = " & Dr("CLICFC")
                Dim Ds1 As DataSet = Datos.Sel(Sql)
                If Ds1.Tables(0).Rows.Count > 0 Then
                    Dr_Nuevo = Ds1.Tables(0).Rows(0)
                Else
                    ' A new target factura copies the source header, is numbered from accumulator
                    ' 13 and has SII, IVA and surcharge flags set to 'N'.
                    Dr_Nuevo = Datos.New_row("CFC")
                    For i = 0 To Dr_Nuevo.Table.Columns.Count - 1
                        Dr_Nuevo(i) = Dr(i)
                    Next
                    Dr_Nuevo("TIPCFC") = "1"
                    Dr_Nuevo("NUMCFC") = Contador_Acu(Error_Numeracion, "", "G", 13)
                    Dr_Nuevo("SIISNCFC") = "N"
                    Ds_Cli = Datos.Get_Cli(Error_Numeracion, Dr("CLICFC"))
                    Dr_Nuevo("IVACFC") = "N"
                    Dr_Nuevo("REQCFC") = "N"
                    Datos.Graba("CFC", Dr_Nuevo, "A")
                End If
                Dim Lin_Nueva As Integer = Valor(Datos.Sel_Parametros("SELECT 10+ISNULL(MAX(LINDFC),0) FROM DFC WHERE DOCDFC = @P0 AND TIPDFC = '1' AND CDCDFC = @P1", Dr("DOCCFC"), Dr_Nuevo("NUMCFC")).Tables(0).Rows(0)(0))
                ' The moved line is numbered after the target's last line. A non-numeric Lin throws in Linea_Sql here,
                ' after any new header has been saved.
                Sql = "UPDATE DFC SET TIPDFC = '1', CDCDFC = " & Dr_Nuevo("NUMCFC") & ", LINDFC = @P0 WHERE DOCDFC = '" & Texto_Sql(Dr("DOCCFC")) & "' AND TIPDFC = '" & Texto_Sql(Dr("TIPCFC")) & "' AND CDCDFC = " & Dr("NUMCFC") & " AND LINDFC = " & Linea_Sql(Lin)
                Datos.Sql_Parametros(Sql, Lin_Nueva)
                ' Both facturas are recalculated because one has lost a line and the other has
                ' gained it.
                Actualiza_Totales_Doc("E", Dr("DOCCFC"), Dr("TIPCFC"), Dr("NUMCFC"), -1, No_Hagas_Activated)
                Actualiza_Totales_Doc("E", Dr_Nuevo("DOCCFC"), Dr_Nuevo("TIPCFC"), Dr_Nuevo("NUMCFC"), -1, No_Hagas_Activated)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Moves line Lin from each matching open type '0' albarán into today's open type '1' albarán
    ''' for the same customer.
    ''' </summary>
    Private Sub Cambia_Tipo_Linea_Albaran_Cliente_01(Doc As String, Tip As String, Num As String, Lin As String)
        Dim Ds As DataSet
        Dim Ds_Cli As DataSet
        Dim Dr_Nuevo, Dr As DataRow
        Dim Sql As String
        Dim Filtr As String
        Dim i As Integer
        Dim Contador As Integer = 0
        Dim Lin_Nueva As Integer
        Dim Error_Numeracion As Boolean

        Filtr = ""
        If Nada(Doc, False) = False Or Nada(Tip, False) = False Or Nada(Num, False) = False Then
            Filtr = Filtr & Construct(Doc, "DOCCAC", "A") & Construct(Tip, "TIPCAC", "A") & Construct(Num, "NUMCAC", "N")
        End If
        If Filtr <> "" Then
            Sql = "SELECT * FROM CAC WHERE ESTCAC <> 'X' AND TIPCAC = '0' " & Filtr
            Ds = Datos.Sel(Sql)
            For Each Dr In Ds.Tables(0).Rows
                Contador = Contador + 1
                ' An albarán is reused only if it is dated Glo_Hoy and not closed, so lines moved
                ' on different days go to separate albaranes.
                Sql = "SELECT * FROM CAC WHERE DOCCAC = '" & Replace(Doc, "'", "''") & "' AND TIPCAC = '1' AND CLICAC = " & Dr("CLICAC") & " AND FECCAC = '" & Glo_Hoy & "' AND ESTCAC <> 'X'"
                Dim Ds1 As DataSet = Datos.Sel(Sql)
                If Ds1.Tables(0).Rows.Count > 0 Then
                    Dr_Nuevo = Ds1.Tables(0).Rows(0)
                Else
                    Dr_Nuevo = Datos.New_row("CAC")
                    For i = 0 To Dr_Nuevo.Table.Columns.Count - 1
                        Dr_Nuevo(i) = Dr(i)
                    Next
                    ' A new target takes today's date and time and a number from accumulator 12,
                    ' keeping the rest of the source header.
                    Dr_Nuevo("FECCAC") = Glo_Hoy
                    Dr_Nuevo("HORCAC") = Hora()
                    Dr_Nuevo("TIPCAC") = "1"
                    Dr_Nuevo("NUMCAC") = Contador_Acu(Error_Numeracion, "", "G", 12)
                    Ds_Cli = Datos.Get_Cli(Error_Numeracion, Dr("CLICAC"))
                    Dr_Nuevo("IVACAC") = "N"
                    Dr_Nuevo("REQCAC") = "N"
                    Datos.Graba("CAC", Dr_Nuevo, "A")
                End If
                ' This follows the same rule as for facturas: 10 past the target's highest line,
                ' or 10 when it has none.
                Sql = "SELECT 10+ISNULL(MAX(LINDAC),0) FROM DAC WHERE DOCDAC = '" & Texto_Sql(Dr("DOCCAC")) & "' AND TIPDAC = '1' AND CDCDAC = " & Dr_Nuevo("NUMCAC")
                Lin_Nueva = Valor(Datos.Sel(Sql).Tables(0).Rows(0)(0))

                ' The source albarán's number is prefixed to the line text, so a line "Caja" moved
                ' from albarán 57 becomes "57Caja". Unlike the factura version, the new line
                ' number is built into the SQL text.
                Sql = "UPDATE DAC SET TIPDAC = '1', CDCDAC = " & Dr_Nuevo("NUMCAC") & ", LINDAC = " & Lin_Nueva & ", TEXDAC = '" & Texto_Sql(Dr("NUMCAC")) & "' + ISNULL(TEXDAC,'') WHERE DOCDAC = '" & Texto_Sql(Dr("DOCCAC")) & "' AND TIPDAC = '" & Texto_Sql(Dr("TIPCAC")) & "' AND CDCDAC = " & Dr("NUMCAC") & " AND LINDAC = " & Linea_Sql(Lin)
                Datos.Sql(Sql)
                Actualiza_Totales_Doc("E", Dr("DOCCAC"), Dr("TIPCAC"), Dr("NUMCAC"), -1, No_Hagas_Activated)
                Actualiza_Totales_Doc("E", Dr_Nuevo("DOCCAC"), Dr_Nuevo("TIPCAC"), Dr_Nuevo("NUMCAC"), -1, No_Hagas_Activated)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The line number is parsed as an invariant decimal and written back out, so only numeric text
    ''' reaches the SQL. "20" and "2E1" both give "20", and "10,5" throws a FormatException.
    ''' </summary>
    Private Shared Function Linea_Sql(Lin As String) As String
        Return Decimal.Parse(Lin, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
