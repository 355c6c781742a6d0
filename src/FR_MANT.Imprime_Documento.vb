' Custom-draws the headers of the Tab control and builds a print request for a document.
' OnDrawItem repaints every tab page on each call, choosing background and text brushes either
' from three-character codes in the page's Tag or from fixed codes when Version11(EstFrm) is true.
' Imprime_Documento picks a report file pattern and a header prefix from the document type and the
' Glo_Tallas flags, then passes both to Procesa_Funcion as one command string.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Region " Codigo generado por el Diseñador de Windows Forms "

#End Region

    Private Sub OnDrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        ' Skips all painting once Saliendo is set.
        If Saliendo Then Exit Sub
        Dim g As System.Drawing.Graphics = e.Graphics
        Dim itemRect As Rectangle

        ' All tabs are redrawn on every call, not just the item in e.Index.
        For Each tp As TabPage In Tab.TabPages
            If tp IsNot Nothing Then
                itemRect = Tab.GetTabRect(tp.TabIndex)
                ' The rectangle is narrowed by 10 only when Version11 is on and ResolucionX
                ' differs from 1.
                If Version11(EstFrm) And ResolucionX <> 1 Then
                    itemRect.Width = itemRect.Width - 10
                End If
                ' The Tag holds the background code in characters 1 to 3 and the text code in
                ' characters 5 to 7; a Tag of "501-802" gives "501" and "802".
                If Not Nada(Mid(CStr(tp.Tag), 1, 3), False) Then
                    If Version11(EstFrm) Then
                        If tp.TabIndex = Tab.SelectedIndex Then
                            g.FillRectangle(MiBrocha("501", " COLOR DE PESTAÑA ", Pantalla), itemRect)
                        Else
                            g.FillRectangle(MiBrocha("805", " COLOR DE PESTAÑA ", Pantalla), itemRect)
                        End If
                    Else
                        g.FillRectangle(MiBrocha(Mid(CStr(tp.Tag), 1, 3), " COLOR DE PESTAÑA ", Pantalla), itemRect)
                    End If
                End If

                Dim b As Brush
                If Version11(EstFrm) Then
                    b = MiBrocha("801", "", "")
                Else
                    b = MiBrocha("501", "", "")
                End If
                If Not Nada(Mid(CStr(tp.Tag), 5, 3), False) Then
                    If Version11(EstFrm) Then
                        b = MiBrocha("805", " COLOR DE PESTAÑA ", Pantalla)
                    Else
                        b = MiBrocha(Mid(CStr(tp.Tag), 5, 3), " COLOR DE PESTAÑA ", Pantalla)
                    End If
                End If

                Dim Clave As Single = Resolu(CStr(TabFontSize), "X", CInt(PantaOriginalX), CInt(PantaOriginalY), "TABFONTSIZE")

                ' The selected tab gets bold text with brush "502" under Version11 and underlined
                ' text otherwise; the others use regular text, always at y = 2.
                If tp.TabIndex = Tab.SelectedIndex Then
                    If Version11(EstFrm) Then
                        b = MiBrocha("502", " COLOR DE PESTAÑA ", Pantalla)
                        Using f As New Font("ARIAL", Clave, FontStyle.Bold)
                            g.DrawString(tp.Text, f, b, itemRect.X + 4, 2)
                        End Using
                    Else
                        Using f As New Font("ARIAL", Clave, FontStyle.Underline)
                            g.DrawString(tp.Text, f, b, itemRect.X + 4, 2)
                        End Using
                    End If
                Else
                    Using f As New Font("ARIAL", Clave, FontStyle.Regular)
                        g.DrawString(tp.Text, f, b, itemRect.X + 4, 2)
                    End Using
                End If

            End If
        Next
    End Sub

    Private Sub Imprime_Documento(ByVal Doc As String, ByVal Tip As String, ByVal Num As String, ByVal Doc_ER As String)
        Dim Sufijo As String
        ' Only "DOC-E" or "E" give suffix "E"; any other value, including empty, gives "R".
        If Doc_ER = "DOC-E" Or Doc_ER = "E" Then Sufijo = "E" Else Sufijo = "R"

        Dim Pre_Fic_Cab As String = Set_Fic_Cab(Doc, Sufijo)
        Dim Fic_Listin As String
        ' With prefix P, a ticket gives "P_10*.RPT" and other types give "P*.RPT".
        If Tip = "1" Then ' Es un ticket 
            Fic_Listin = Pre_Fic_Cab & "_10*.RPT"
        Else
            Fic_Listin = Pre_Fic_Cab & "*.RPT"
        End If
        ' These checks replace both the pattern and the prefix; under Glo_TallasTPV an "ALB" keeps
        ' the default pattern.
        If Glo_TallasTPV And Doc = "FAC" Then
            Fic_Listin = "CDCF*.RPT"
            Pre_Fic_Cab = "CDCTC"
        End If
        If Not Glo_TallasTPV And Glo_Tallas And Doc = "ALB" Then
            Fic_Listin = "CDCA*.RPT"
            Pre_Fic_Cab = "CDCTC"
        End If
        If Not Glo_TallasTPV And Glo_Tallas And Doc = "FAC" Then
            Fic_Listin = "CDCF*.RPT"
            Pre_Fic_Cab = "CDCTC"
        End If

        ' For "FAC", Tip "2", Num "15" and prefix "CDCTC" this sends
        ' "(FUN-IMPRIMELIS=CDCF*.RPT|(FUN-CONSTRUYE-=S|DOCCDCTC|FAC|A|TIPCDCTC|2|A|NUMCDCTC|15|N)||)".
        Procesa_Funcion("(FUN-IMPRIMELIS=" & Fic_Listin & _
            "|(FUN-CONSTRUYE-=S|DOC" & Pre_Fic_Cab & "|" & Doc & "|A|TIP" & Pre_Fic_Cab & "|" & Tip & "|A|NUM" & Pre_Fic_Cab & "|" & Num & "|N)||)")

    End Sub

End Class
