' Both checks pair the PABTIPO parameter with the document prefix ("01" with "FA", "02" with
' "AL"); Es_Todo_1 requires Pab of exactly 100, while Es_Algo_1 accepts any positive Pab behind a
' flag gate.
Partial Public Class FR_MANT
    Inherits Form

#Region "SALFONT"
    Public Function Es_Todo_1(ByVal DocFin As String, ByVal Pab As Integer) As Boolean
        ' And binds tighter than Or, so each type is matched to its own prefix before the Pab test
        ' applies.
        If (Par("PABTIPO") = "01" And Mid(DocFin, 1, 2) = "FA" Or Par("PABTIPO") = "02" And Mid(DocFin, 1, 2) = "AL") And Pab = 100 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function Es_Algo_1(ByVal DocFin As String, ByVal Pab As Integer) As Boolean
        ' Returns False only when both the SUALFONT company flag and Glo_Desarrollo are off.
        If Not Empresa("SUALFONT") And Not Glo_Desarrollo Then
            Return False
        Else
            If (Par("PABTIPO") = "01" And Mid(DocFin, 1, 2) = "FA" Or Par("PABTIPO") = "02" And Mid(DocFin, 1, 2) = "AL") And Pab > 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
#End Region
End Class
