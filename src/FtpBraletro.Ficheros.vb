Imports System.IO

' The text files that a transfer (Procesa_Traspaso) sends or receives through FTP: one line of
' field names, then one line a row, the values separated by tabs.
Partial Module FtpBraletro

    ' Writes the fields Campos ("*" or a list split by commas) of the rows of Tabla that meet Cond
    ' into Fichero.
    Public Sub Envia_1_Fichero(ByVal Tabla As String, ByVal Campos As String, ByVal Cond As String, ByVal Fichero As String, ByVal IdPanta As Short)
        Dim Ds As DataSet
        Dim Fila As DataRow
        Dim Valores As New List(Of String)
        Dim NumFic As Integer

        If Nada(Campos) Then Campos = "*"
        ' The transfer may have turned its WHERE into AND to join it to a query of its own.
        If UCase(Left(LTrim(Cond), 4)) = "AND " Then Cond = "WHERE " & Mid(LTrim(Cond), 5)
        If IdPanta <> -1 Then Forms(IdPanta).Panta.Msg1.Text = "Enviando " & Tabla & " a " & Fichero

        Ds = Sel("SELECT " & Campos & " FROM " & Tabla & " " & Cond)

        NumFic = FreeFile()
        FileOpen(NumFic, Fichero, OpenMode.Output)
        For Each Columna As DataColumn In Ds.Tables(0).Columns
            Valores.Add(Columna.ColumnName)
        Next
        PrintLine(NumFic, String.Join(vbTab, Valores))
        For Each Fila In Ds.Tables(0).Rows
            Valores.Clear()
            For Each Valor As Object In Fila.ItemArray
                Valores.Add(Replace(Replace(Replace(Cadena(Valor), vbTab, " "), vbCr, " "), vbLf, " "))
            Next
            PrintLine(NumFic, String.Join(vbTab, Valores))
        Next
        FileClose(NumFic)
    End Sub

    ' Records the rows of Fichero in Tabla. Cabecera "S": the first line names the fields, as
    ' Envia_1_Fichero writes it; otherwise the values follow the table's own column order.
    ' Lineas_Omitidas rows are skipped first, Borra_Tabla empties the table before, Avisa "S"
    ' tells how many rows were recorded.
    Public Sub Recibe_1_Fic_Asc(ByVal Tabla As String, ByVal Lineas_Omitidas As Integer, ByVal Borra_Tabla As Boolean, ByVal Cabecera As String, ByVal Fichero As String, ByVal Avisa As String, ByVal IdPanta As Short)
        Dim Nombres() As String = Nothing
        Dim Valores() As String
        Dim Fila As DataRow
        Dim Linea As String
        Dim NumFic As Integer
        Dim Leidas As Integer = 0
        Dim Grabadas As Integer = 0
        Dim Ha_Grabado As Boolean

        If Not File.Exists(Fichero) Then
            If Avisa = "S" Then MsgBox("No se ha recibido el fichero " & Fichero)
            Exit Sub
        End If
        If IdPanta <> -1 Then Forms(IdPanta).Panta.Msg1.Text = "Recibiendo " & Fichero & " en " & Tabla
        If Borra_Tabla Then Sql("DELETE FROM " & Tabla)

        NumFic = FreeFile()
        FileOpen(NumFic, Fichero, OpenMode.Input)
        Do While Not EOF(NumFic)
            Linea = LineInput(NumFic)
            Fila = New_row(Tabla)
            If Nombres Is Nothing Then
                If Cabecera = "S" Then
                    Nombres = Split(Linea, vbTab)
                    Continue Do
                End If
                Nombres = (From Columna As DataColumn In Fila.Table.Columns Select Columna.ColumnName).ToArray()
            End If
            If Linea = "" Then Continue Do
            Leidas += 1
            If Leidas <= Lineas_Omitidas Then Continue Do

            Valores = Split(Linea, vbTab)
            For i = 0 To Math.Min(Nombres.Length, Valores.Length) - 1
                If Fila.Table.Columns.Contains(Nombres(i)) Then
                    If Valores(i) = "" And Fila.Table.Columns(Nombres(i)).DataType IsNot GetType(String) Then
                        Fila(Nombres(i)) = DBNull.Value
                    Else
                        Fila(Nombres(i)) = Valores(i)
                    End If
                End If
            Next
            QuitarNulos(Fila)
            Graba(Tabla, Fila, "", "", Ha_Grabado)
            If Ha_Grabado Then Grabadas += 1
        Loop
        FileClose(NumFic)

        If Avisa = "S" Then MsgBox(Grabadas & " registros recibidos en " & Tabla)
    End Sub

End Module
