' Imports a pizzeria's data file into the SQL Server catalog through Procesa_Traspaso, and
' provides two helpers that decide whether a field name belongs to a given file. Recoge_Pizza runs
' five transfers in a fixed order: articles first, then one invoice-header pass for each of the
' four payment columns, then the invoice lines. The two matching functions share one suffix rule,
' with an extra match at character 4 for PRE, INM and HINM. Es_Del_Fichero reads the shared fields
' Lfic and Fic rather than taking the file as a parameter.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine

Imports CrystalDecisions.Shared


Imports System.Data.OleDb

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Finaliza_Cortc(Ser As String, Num As String)
        Dim RowD As DataRow
        ' Ser has its single quotes doubled, and Num goes through Val, so a non-numeric number
        ' queries for 0.
        Dim Dr As DataSet = Datos.Sel("SELECT * FROM DORTM WHERE SERDORTM = '" & Replace(Ser, "'", "''") & "' AND NUMDORTM = " & Val(Num))
        For Each RowD In Dr.Tables(0).Rows
        Next
    End Sub

    Private Sub Recoge_Pizza(Fichero As String, Pizzeria As Integer, Pass As String)
        ' Each transfer builds the same pipe-separated SQL Server connection string from the
        ' global settings and maps source columns to target columns in list order.
        Procesa_Traspaso("", "", Fichero, "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & Glo_SqlPass, _
                         "ARTICULOS", "ART", "A", "CODIGO,DESCRIPCION,PRECIO", _
                         "CODART,DESART,PV1ART", _
                         "", Pass)

        Dim CTpv As Integer
        ' Each payment column gets its own code from the pizzeria number, plus a fixed client from
        ' 9991 to 9994; for pizzeria 3, cash is 31 and the cards are 32, 33 and 34, with the
        ' document written as "A03".
        CTpv = Pizzeria * 10 + 1
        ' An invoice is picked up by every payment pass whose amount is above zero, so an invoice
        ' paid partly in cash and partly by card is selected twice.
        Procesa_Traspaso("", "COBRADO_METALICO_1 > 0", Fichero, "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & Glo_SqlPass, _
                         "FACTURAS", "CAC", "A", "'A" & Format(Pizzeria, "00") & "',0,NUMERO_FACTURA,'P',FECHA_FACTURA," & CTpv & ",9991,01,COBRADO_METALICO_1,COBRADO_METALICO_1," & Pizzeria & ",MESA,DEPARTAMENTO,COMENSALES,'S','N',7", _
                         "DOCCAC,TIPCAC,NUMCAC,ESTCAC,FECCAC,FPACAC,CLICAC,DIECAC,TOTCAC,BRUCAC,AGECAC,NRECAC,SRECAC,NBUCAC,IVACAC,REQCAC,IV1CAC", _
                         "", Pass)

        CTpv = Pizzeria * 10 + 2
        Procesa_Traspaso("", "COBRADO_TARJETA_1 > 0", Fichero, "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & Glo_SqlPass, _
                         "FACTURAS", "CAC", "A", "'A" & Format(Pizzeria, "00") & "',0,NUMERO_FACTURA,'P',FECHA_FACTURA," & CTpv & ",9992,01,COBRADO_TARJETA_1,COBRADO_TARJETA_1," & Pizzeria & ",MESA,DEPARTAMENTO,COMENSALES,'S','N',7", _
                         "DOCCAC,TIPCAC,NUMCAC,ESTCAC,FECCAC,FPACAC,CLICAC,DIECAC,TOTCAC,BRUCAC,AGECAC,NRECAC,SRECAC,NBUCAC,IVACAC,REQCAC,IV1CAC", _
                         "", Pass)

        CTpv = Pizzeria * 10 + 3
        Procesa_Traspaso("", "COBRADO_TARJETA_2 > 0", Fichero, "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & Glo_SqlPass, _
                         "FACTURAS", "CAC", "A", "'A" & Format(Pizzeria, "00") & "',0,NUMERO_FACTURA,'P',FECHA_FACTURA," & CTpv & ",9993,01,COBRADO_TARJETA_2,COBRADO_TARJETA_2," & Pizzeria & ",MESA,DEPARTAMENTO,COMENSALES,'S','N',7", _
                         "DOCCAC,TIPCAC,NUMCAC,ESTCAC,FECCAC,FPACAC,CLICAC,DIECAC,TOTCAC,BRUCAC,AGECAC,NRECAC,SRECAC,NBUCAC,IVACAC,REQCAC,IV1CAC", _
                         "", Pass)

        CTpv = Pizzeria * 10 + 4
        Procesa_Traspaso("", "COBRADO_TARJETA_3 > 0", Fichero, "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & Glo_SqlPass, _
                         "FACTURAS", "CAC", "A", "'A" & Format(Pizzeria, "00") & "',0,NUMERO_FACTURA,'P',FECHA_FACTURA," & CTpv & ",9994,01,COBRADO_TARJETA_3,COBRADO_TARJETA_3," & Pizzeria & ",MESA,DEPARTAMENTO,COMENSALES,'S','N',7", _
                         "DOCCAC,TIPCAC,NUMCAC,ESTCAC,FECCAC,FPACAC,CLICAC,DIECAC,TOTCAC,BRUCAC,AGECAC,NRECAC,SRECAC,NBUCAC,IVACAC,REQCAC,IV1CAC", _
                         "", Pass)

        ' The UNIDADES>0 filter keeps PRECIO_LINEA/UNIDADES from dividing by zero; for example, a
        ' line price of 12 over 3 units gives a unit price of 4. The pizzeria number is used as
        ' the warehouse.
        Procesa_Traspaso("", "UNIDADES>0", Fichero, "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & Glo_SqlPass, _
                         "HISTORICO_LINEAS_2", "DAC", "A", "'A" & Format(Pizzeria, "00") & "',0,NUMERO_FACTURA,ORDEN_CODIGO,ARTICULO_CODIGO,TEXTO_ARTICULO,UNIDADES,PRECIO_LINEA/UNIDADES,PRECIO_LINEA," & Pizzeria & "", _
                         "DOCDAC,TIPDAC,CDCDAC,LINDAC,CODDAC,DESDAC,CANDAC,PREDAC,TOTDAC,ALMDAC", _
                         "(FUN-COMPROBAR-=)", Pass)
    End Sub

    Private Function Es_Del_Fichero(Texto As String, Lista As String) As Boolean
        ' The name must be longer than the suffix; for example, with Fic "CLI", "CODCLI" ends in
        ' "CLI" and matches. A non-empty Lista then forces False, but the PRE/INM/HINM prefix
        ' check below can still set True.
        If Lfic > 0 And Len(Texto) > Lfic Then
            Es_Del_Fichero = False
            If Mid(Texto, Len(Texto) - Lfic + 1, Lfic) = Fic Then Es_Del_Fichero = True
            If Lista <> "" Then Es_Del_Fichero = False
            If Fic = "PRE" Or Fic = "INM" Or Fic = "HINM" Then
                ' These files also match on the code starting at character 4, except names containing "INMM".
                If Mid(Texto, 4, Len(Fic)) = Fic And InStr(Texto, "INMM") = 0 Then
                    Es_Del_Fichero = True
                End If
            End If
            ' "WCLI" is rejected even though its suffix matches.
            If Texto = "WCLI" Then Es_Del_Fichero = False
        End If
        ' For BORI01, any name that is a column of a new row of that table counts, even when the
        ' length checks above failed.
        If Fic = "BORI01" Then
            If Datos.New_row(Fic).Table.Columns.IndexOf(Texto) <> -1 Then Es_Del_Fichero = True
        End If
    End Function


    ''' <summary>
    ''' Applies the same suffix and character-4 rules to the file passed in, without the Lista, INMM
    ''' or WCLI exclusions; it returns False for an empty file name.
    ''' </summary>
    Private Function Es_De_Este_Fichero(Texto As String, Fichero As String) As Boolean
        Dim Lar As Short = Len(Fichero)
        If Len(Texto) > Lar And Fichero <> "" Then
            Es_De_Este_Fichero = False
            If Mid(Texto, Len(Texto) - Lar + 1, Lar) = Fichero Then Es_De_Este_Fichero = True

            If Fichero = "PRE" Or Fichero = "INM" Or Fichero = "HINM" Then
                ' For example, with Fichero "PRE", "CODPREX" matches because characters 4 to 6 are
                ' "PRE".
                If Mid(Texto, 4, Lar) = Fichero Then Es_De_Este_Fichero = True
            End If

        End If
    End Function

End Class
