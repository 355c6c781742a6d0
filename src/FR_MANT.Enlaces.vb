Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks up the value of field Txt in the tables its links name, and fills the fields the
    ''' links name from the row found. Link k is part k of each of:
    '''   En1  (TABLE|DEST1|DEST2...)  the table, then the fields of this screen to fill;
    '''   En2  (KEY|SRC1|SRC2...)      the table's column holding Txt's value, then the columns
    '''                                whose values go to DEST1, DEST2...;
    '''   En4  an extra condition for every lookup (it may name fields with @).
    ''' The hidden box ENL_kTABLE_FIELD gets "1" when the row exists, "0" when not (the DEST
    ''' fields are then emptied); saving checks those boxes (Enlace_Ok). A lookup is repeated for
    ''' the same value only when Forzar; with Solo_Marca the boxes are set and no field is filled.
    ''' </summary>
    Private Sub Haz_Enlazas(ByVal Txt As MiTextbox, ByVal Forzar As Boolean, ByVal Solo_Marca As Boolean)
        Dim Enlaces(), Columnas() As String
        Dim Destinos(), Origenes() As String
        Dim Caja As MiTextbox
        Dim Ds As DataSet
        Dim Condicion As String
        Dim Clave As Object
        Dim Encontrado As Boolean

        If Txt Is Nothing OrElse Txt.En1 = "" Then Exit Sub
        Enlaces = Get_Partes(Txt.En1)
        Columnas = Get_Partes(Txt.En2)
        For K As Integer = 1 To UBound(Enlaces)
            Destinos = Get_Campos(Quita_Parentesis(Enlaces(K)))
            If Destinos(1) = "" OrElse Mid(Destinos(1), 1, 1) = "=" Then Continue For
            If Not Existe_Texto("ENL_" & K & Destinos(1) & "_" & Txt.Nombre) Then Continue For
            Caja = Texto("ENL_" & K & Destinos(1) & "_" & Txt.Nombre)
            If Not Forzar AndAlso Cadena(Caja.Tag) = Txt.Text AndAlso Caja.Text <> "" Then Continue For
            Caja.Tag = Txt.Text

            Encontrado = False
            Ds = Nothing
            If K <= UBound(Columnas) AndAlso Not Nada(Txt.Text, False) Then
                Origenes = Get_Campos(Quita_Parentesis(Columnas(K)))
                If Origenes(1) <> "" Then
                    Condicion = Origenes(1) & " = @P0"
                    If Txt.En4 <> "" Then Condicion = Condicion & " AND (" & Traduce_Campos(Quita_Parentesis(Txt.En4), False) & ")"
                    If Txt.Tip = "N" Then Clave = Valor(Txt.Text) Else Clave = Txt.Text
                    Try
                        Ds = Lee_Sql("SELECT TOP 1 * FROM " & Destinos(1) & " WHERE " & Condicion, If(Cadena(Cnn) = "", Datos.Genera_Cnn(""), Cnn), Clave)
                        Encontrado = Ds.Tables(0).Rows.Count > 0
                    Catch ex As Exception
                        Depura("Enlace " & Txt.Nombre & " con " & Destinos(1) & ": " & ex.Message, False)
                    End Try
                End If
            End If
            Caja.Text = IIf(Encontrado, "1", "0")
            If Solo_Marca Then Continue For

            Origenes = If(K <= UBound(Columnas), Get_Campos(Quita_Parentesis(Columnas(K))), New String() {"", ""})
            For D As Integer = 2 To UBound(Destinos)
                If Encontrado AndAlso D <= UBound(Origenes) AndAlso Ds.Tables(0).Columns.IndexOf(Origenes(D)) <> -1 Then
                    Pon_Valor_Enlace(Destinos(D), Ds.Tables(0).Rows(0)(Origenes(D)))
                ElseIf Not Encontrado Then
                    Pon_Valor_Enlace(Destinos(D), "")
                End If
            Next
        Next
    End Sub

    ''' <summary>Writes a value a link found into field or label Destino, edited as the field's type asks.</summary>
    Private Sub Pon_Valor_Enlace(ByVal Destino As String, ByVal Dato As Object)
        Dim Campo As MiTextbox
        If Existe_Texto(Destino) Then
            Campo = Texto(Destino)
            If Dato Is DBNull.Value OrElse Cadena(Dato) = "" Then
                Campo.Text = ""
            ElseIf Campo.Tip = "N" Then
                Campo.Text = mk_edit(Campo.Formato, Cadena(Dato), False)
            ElseIf Campo.Tip = "F" Then
                Campo.Text = mk_fec(Cadena(Dato))
            Else
                Campo.Text = RTrim(Cadena(Dato))
            End If
        ElseIf Existe_Label(Destino) Then
            Label(Destino).Text = RTrim(Cadena(Dato))
        End If
    End Sub

End Class
