' Runs a list of action commands once for each row of a data table, then formats values shown in
' text boxes. Both loop methods set Procesando_Bucle while they run and publish the current row in
' a shared field (Fila_Comu2 or Fila_Comun) before each command. Procesa_Funcion reads that shared
' state and can set Glo_Salta_Fila_Bucle to end the remaining commands for the current row.
' Asigna_y_Edita fills a text box and then hands it to Edita_Texto for number or date formatting.
Imports MimeKit
Imports System.Drawing.Printing
Imports CrystalDecisions.Shared
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TrackBar
Imports System.Data.SqlClient
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports AxEPELOCXLib
Imports Microsoft.PointOfService
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Security.Cryptography
Imports CrystalDecisions.ReportSource
Imports Microsoft.Reporting.WinForms
Imports WinSCP
Imports SigPlusNET
Imports Utilidades_Tablets
Imports System.Runtime.Remoting

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    Private Sub Procesa_Bucle2(ByVal Seleccion As String, ByVal WAcciones As String)

        Rarena()
        Dim D_Es As DataSet
        Dim E As Short
        Dim Strem() As String

        ' "LISTA", or any text without SELECT, loops over Es_Comun; text containing SELECT (case
        ' ignored) is translated and run as a query, and the result table is renamed from Fic_Sel.
        If Seleccion = "LISTA" Then
            D_Es = Es_Comun
        Else
            If InStr(UCase(Seleccion), "SELECT") > 0 Then
                Seleccion = Quita_Parentesis(Traduce_Funciones(Seleccion))
                D_Es = Datos.Sel(Seleccion, "", "", False, False, "", "", False)
                If D_Es.Tables.Count = 0 Then
                    If Not Ejecutando_Tarea Then
                        MsgBox("ERROR EN DATOS BUCLE")
                    End If
                    Exit Sub
                End If
                D_Es.Tables(0).TableName = Fic_Sel(Seleccion)
            Else
                D_Es = Es_Comun
            End If
        End If
        ' An empty data set ends the loop before any flag is set, and the message shows only when
        ' neither Ejecutando_Tarea nor Glo_Automatico is true.
        If D_Es.Tables.Count = 0 Then
            If Not Ejecutando_Tarea And Not Glo_Automatico Then
                MsgBox("Selección de datos incorrecta para bucle")
            End If
            Exit Sub
        End If
        Fila_Comu2 = Nothing
        Procesando_Bucle = True
        Rarena()
        For Each W_Fila_Comun As DataRow In D_Es.Tables(0).Rows
            Glo_Salta_Fila_Bucle = False
            If Empresa("RIEGOS01") Then
                If Pantalla = "M-CLI" And InStr(WAcciones, "FUN-ENVIAR-EMA") > 0 Then
                    Comm_Par5 = "DESDE M-CLI"
                End If
            End If
            Fila_Comu2 = W_Fila_Comun
            ' The command list is re-split for every row, so field translations done on one row
            ' never carry into the next.
            Strem = Get_Partes(WAcciones)
            ' Element 0 of the Get_Partes result is skipped.
            For E = 1 To UBound(Strem)
                Rarena()
                ' Commands containing "!P-EMA" are translated twice, first with False and then
                ' with True, against the row just placed in Fila_Comu2.
                If InStr(Strem(E), "!P-EMA") > 0 Then
                    Strem(E) = Traduce_Campos(Strem(E), False)
                    Strem(E) = Traduce_Campos(Strem(E), True)
                End If
                Procesa_Funcion(Strem(E))

                If Glo_Salta_Fila_Bucle = True Then
                    ' This leaves only the command loop, so processing goes on with the next data
                    ' row.
                    Exit For
                End If

            Next E
        Next
        Procesando_Bucle = False
        Rnormal()
        Fila_Comu2 = Nothing
        D_Es = Nothing
        Rnormal()
    End Sub
    Public Sub XML_Ds_Comun_Tabla_Bucledatos(ByVal Tabla As String, ByVal WAcciones As String)
        Fila_Comun = Nothing
        Procesando_Bucle = True
        Rarena()
        ' Fila_Comun, the shared field, is the loop variable itself, so it holds each row while
        ' its commands run.
        For Each Fila_Comun In Ds_Comun.Tables(Tabla).Rows
            ' Ultimo_Aviso is cleared for every row before its commands run.
            Ultimo_Aviso = ""
            Glo_Salta_Fila_Bucle = False
            Dim Strem() As String
            Strem = Get_Partes(WAcciones)
            For E As Integer = 1 To UBound(Strem)
                Rarena()
                If InStr(Strem(E), "!P-EMA") > 0 Then
                    Strem(E) = Traduce_Campos(Strem(E), False)
                    Strem(E) = Traduce_Campos(Strem(E), True)
                End If
                Procesa_Funcion(Strem(E))

                If Glo_Salta_Fila_Bucle = True Then
                    Exit For
                End If

            Next E
        Next
        Procesando_Bucle = False
        Rnormal()
        Fila_Comun = Nothing
        Rnormal()
    End Sub
    Private Sub Asigna_y_Edita(Wtxt As MiTextbox, Valor As Object)
        ' A DBNull value becomes an empty string before it is assigned to the box.
        If Valor Is DBNull.Value Then
            Valor = ""
        End If
        Wtxt.Text = Valor
        Edita_Texto(Wtxt)
    End Sub

    Private Sub Edita_Texto(Wtxt As MiTextbox)
        ' Types "A" and "M", type "N" with format "0", and any of the Buscando,
        ' Habilitando_Aceptar or Deshabilita_Edicion states leave the text as typed.
        If Not (Wtxt.Tip = "A" Or Wtxt.Tip = "M" Or (Wtxt.Tip = "N" And Wtxt.Formato = "0") Or Buscando Or Habilitando_Aceptar Or (Deshabilita_Edicion)) Then
            ' The caller's Desactiva_TextChange value is saved here and restored after formatting,
            ' so nested calls keep it.
            Dim SDesactiva_TextChange As Boolean = Desactiva_TextChange
            Desactiva_TextChange = True
            Select Case Wtxt.Tip
                Case "N"
                    If Not wilcard(Wtxt.Text) Then
                        Wtxt.Text = mk_edit(Wtxt.Formato, Wtxt.Text, False)
                    End If
                Case "F"
                    ' Date boxes clear the flag before the mk_fec assignment, unlike numeric
                    ' boxes, which keep it set.
                    Desactiva_TextChange = False
                    Wtxt.Text = mk_fec(Wtxt.Text)
            End Select
            Desactiva_TextChange = SDesactiva_TextChange
        End If
    End Sub


  End Class
