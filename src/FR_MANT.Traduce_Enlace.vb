' Resolves a link spec of the form "=name,ENLACEn" into one part of another text box's En1 to En3
' values, then decides whether the link condition holds. Traduce_Enlace strips the ",ENLACEn"
' suffix, passes the rest (minus "=") to Texto to get Txt, and overwrites Wen1 to Wen3 with part
' n. Enlace_Ok uses it when Wen1 starts with "=". It then checks the NO-OBLIGA flags in Wen3 and a
' companion ENL_ box.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Traduce_Enlace(ByRef Wen1 As String, ByRef Wen2 As String, ByRef Wen3 As String, ByRef Wen4 As String, ByRef Que_Parte As Short, ByRef Txt As MiTextbox)
        Dim a_Campos() As String
        Dim Ch As Short

        Que_Parte = 0
        If InStr(Wen1, ",ENLACE") > 0 Then
            ' Only digits 1 to 9 are tried and the first match wins, so "X,ENLACE2" gives part 2
            ' and leaves Wen1 as "X".
            For Ch = 1 To 9
                If InStr(Wen1, ",ENLACE" & Ch) > 0 Then
                    Wen1 = Replace(Wen1, ",ENLACE" & Ch, "")
                    Que_Parte = Ch
                    Exit For
                End If
            Next
        End If
        If Que_Parte = 0 Then
            Que_Parte = 1
        End If
        Txt = Texto(Replace(Wen1, "=", ""))
        a_Campos = Get_Partes(Txt.En1)
        ' Growing the array keeps the index valid when the value has fewer parts; the added slot
        ' is Nothing.
        If UBound(a_Campos) < Que_Parte Then ReDim Preserve a_Campos(Que_Parte)
        Wen1 = Quita_Parentesis(a_Campos(Que_Parte))
        a_Campos = Get_Partes(Txt.En2)
        If UBound(a_Campos) < Que_Parte Then ReDim Preserve a_Campos(Que_Parte)
        Wen2 = Quita_Parentesis(a_Campos(Que_Parte))
        a_Campos = Get_Partes(Txt.En3)
        If UBound(a_Campos) < Que_Parte Then ReDim Preserve a_Campos(Que_Parte)
        Wen3 = Quita_Parentesis(a_Campos(Que_Parte))
        ' Wen4 is filled only when the caller passed it empty.
        If Wen4 = "" Then
            Wen4 = Quita_Parentesis(Txt.En4)
        End If

    End Sub

    Private Function Enlace_Ok(ByVal Txt As MiTextbox, ByVal Wen1 As String, ByVal Wen3 As String, ByVal Que_Parte As Short) As Boolean
        Dim a_Campos() As String
        Dim Wen2 As String
        Dim Wen4 As String

        a_Campos = Get_Campos(Wen1)
        If Mid(Wen1, 1, 1) = "=" Then
            Wen2 = ""
            Wen4 = ""
            Traduce_Enlace(Wen1, Wen2, Wen3, Wen4, Que_Parte, Txt)
            Wen1 = Txt.En1
            a_Campos = Get_Partes(Wen1)
            If UBound(a_Campos) < Que_Parte Then ReDim Preserve a_Campos(Que_Parte)
            a_Campos = Get_Campos(a_Campos(Que_Parte))
        End If
        ' "NO-OBLIGAB" also contains "NO-OBLIGA", so it enters this branch too.
        If InStr(Wen3, "NO-OBLIGA") > 0 Or Texto("ENL_" & Que_Parte & a_Campos(1) & "_" & Txt.Nombre).Text = "1" Then
            ' With NO-OBLIGAB and the ENL_ box set to "0", the link passes only when Obliga_Enlace
            ' returns False.
            If InStr(Wen3, "NO-OBLIGAB") > 0 AndAlso Texto("ENL_" & Que_Parte & a_Campos(1) & "_" & Txt.Nombre).Text = "0" Then
                Enlace_Ok = Not Obliga_Enlace("NO-OBLIGAB", Txt)
            Else
                Enlace_Ok = True
            End If
        Else
            Enlace_Ok = False
        End If

    End Function

    Private Function Obliga_Enlace(ByVal Obliga As String, ByVal Texto As MiTextbox) As Boolean

        If Obliga = "NO-OBLIGAB" Then
            ' Types "A" and "N" call Nada with different second arguments. An empty result from
            ' either makes the link not required.
            If Texto.Tip = "A" AndAlso Nada(Texto.Text, False) Then
                Return False
            End If
            If Texto.Tip = "N" AndAlso Nada(Texto.Text, True) Then
                Return False
            End If
        End If
        Return True

    End Function

End Class
