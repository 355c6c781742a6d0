' Rebuilds the captions of the button, text and label controls held in MBot, MTxt and MLbl so that
' each caption carries the control's current position in its container. Each array is processed
' the same way: first against the form's own Controls collection with page 0, then against each
' tab page with a page number taken from that page's name. When Avisa is True, a message box is
' shown wherever the stored index and the actual index differ, and the caption is rebuilt either
' way.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Calling with Avisa False rewrites the captions silently.
    ''' </summary>
    Private Sub Arregla_Captions(Avisa As Boolean)
        Dim Pag As Short, P As TabPage, A As Short
        ' Arrays are walked from 1, so element 0 of each array is never touched.
        For A = 1 To UBound(MBot)
            If Controls.IndexOf(MBot(A)) <> -1 Then
                ' The index stored in the caption is compared before the caption is overwritten,
                ' because after the rewrite the old value is lost.
                If Controls.IndexOf(MBot(A)) <> Campos_Ind(MBot(A).Caption) Then
                    If Avisa = True Then MsgBox("AVISO DESARROLLO HA CAMBIADO EL INDICE DE : " & MBot(A).Name & " AVISA A RAMIRO DE ESTE MENSAJE")
                End If
                ' Direct children of the form use page 0 and an empty list argument.
                MBot(A).Caption = Campos_Caption(0, Controls.IndexOf(MBot(A)), "", Campos_Mod_Txt(MBot(A).Caption))
            End If
            ' The tab pages are searched only when Tabs is above zero.
            If Tabs > 0 Then
                For Each P In Tab.TabPages
                    If P.Controls.IndexOf(MBot(A)) <> -1 Then
                        ' Characters 4 and 5 of the page name give the tab number, so a page named
                        ' "Tab03" yields Val("03") = 3 and Pag = 4. A name without digits there
                        ' gives Pag = 1.
                        Pag = 1 + Val(Mid(P.Name, 4, 2)) 'Trae el num de tab para arreglar el caption
                        If P.Controls.IndexOf(MBot(A)) <> Campos_Ind(MBot(A).Caption) Then
                            If Avisa = True Then MsgBox("AVISO DESARROLLO HA CAMBIADO EL INDICE DE : " & MBot(A).Name & ". DE " & Campos_Ind(MBot(A).Caption) & " A " & P.Controls.IndexOf(MBot(A)) & " AVISA A RAMIRO DE ESTE MENSAJE")
                        End If
                        MBot(A).Caption = Campos_Caption(Pag, P.Controls.IndexOf(MBot(A)), "", Campos_Mod_Txt(MBot(A).Caption))
                    End If
                Next
            End If
        Next
        ' Text controls differ from the other two arrays only in passing their Lis value to
        ' Campos_Caption.
        For A = 1 To UBound(MTxt)
            If Controls.IndexOf(MTxt(A)) <> -1 Then
                If Controls.IndexOf(MTxt(A)) <> Campos_Ind(MTxt(A).Caption) Then
                    If Avisa = True Then MsgBox("AVISO DESARROLLO HA CAMBIADO EL INDICE DE : " & MTxt(A).Name & " AVISA A RAMIRO DE ESTE MENSAJE")
                End If
                MTxt(A).Caption = Campos_Caption(0, Controls.IndexOf(MTxt(A)), MTxt(A).Lis, Campos_Mod_Txt(MTxt(A).Caption))
            End If
            If Tabs > 0 Then
                For Each P In Tab.TabPages
                    If P.Controls.IndexOf(MTxt(A)) <> -1 Then
                        Pag = 1 + Val(Mid(P.Name, 4, 2))
                        If P.Controls.IndexOf(MTxt(A)) <> Campos_Ind(MTxt(A).Caption) Then
                            If Avisa = True Then MsgBox("AVISO DESARROLLO HA CAMBIADO EL INDICE DE : " & MTxt(A).Name & ". DE " & Campos_Ind(MTxt(A).Caption) & " A " & P.Controls.IndexOf(MTxt(A)) & " AVISA A RAMIRO DE ESTE MENSAJE")
                        End If
                        MTxt(A).Caption = Campos_Caption(Pag, P.Controls.IndexOf(MTxt(A)), MTxt(A).Lis, Campos_Mod_Txt(MTxt(A).Caption))
                    End If
                Next
            End If
        Next
        ' Labels follow the same steps as the buttons and also pass an empty list argument.
        For A = 1 To UBound(MLbl)
            If Controls.IndexOf(MLbl(A)) <> -1 Then
                If Controls.IndexOf(MLbl(A)) <> Campos_Ind(MLbl(A).Caption) Then
                    If Avisa = True Then MsgBox("AVISO DESARROLLO HA CAMBIADO EL INDICE DE : " & MLbl(A).Name & " AVISA A RAMIRO DE ESTE MENSAJE")
                End If
                MLbl(A).Caption = Campos_Caption(0, Controls.IndexOf(MLbl(A)), "", Campos_Mod_Txt(MLbl(A).Caption))
            End If
            If Tabs > 0 Then
                For Each P In Tab.TabPages
                    If P.Controls.IndexOf(MLbl(A)) <> -1 Then
                        Pag = 1 + Val(Mid(P.Name, 4, 2))
                        If P.Controls.IndexOf(MLbl(A)) <> Campos_Ind(MLbl(A).Caption) Then
                            If Avisa = True Then MsgBox("AVISO DESARROLLO HA CAMBIADO EL INDICE DE : " & MLbl(A).Name & " AVISA A RAMIRO DE ESTE MENSAJE")
                        End If
                        MLbl(A).Caption = Campos_Caption(Pag, P.Controls.IndexOf(MLbl(A)), "", Campos_Mod_Txt(MLbl(A).Caption))
                    End If
                Next
            End If
        Next
    End Sub
End Class
