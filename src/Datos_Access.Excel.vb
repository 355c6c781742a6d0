Partial Module Datos_Access

    ' Reads sheet Hoja (the first sheet when "") of the spreadsheet Fichero (.xls or .xlsx) into
    ' a DataSet: its first row names the columns (an empty heading is F1, F2 ... after its
    ' position) and each following row is a row of the table. A column whose cells are all
    ' numbers is numeric, all dates a date column, else text. Hay turns True when the sheet was
    ' read. A file that cannot be read gives a DataSet with no table; a missing sheet, Nothing.
    Public Function Excel_Ds(ByVal Fichero As String, ByVal Hoja As String, ByRef Hay As Boolean) As DataSet
        Hay = False
        If Not System.IO.File.Exists(Fichero) Then Return New DataSet
        Dim Libro As NPOI.SS.UserModel.IWorkbook
        Try
            Using F As New System.IO.FileStream(Fichero, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                Libro = NPOI.SS.UserModel.WorkbookFactory.Create(F)
            End Using
        Catch ex As Exception
            Depura("Excel_Ds " & Fichero & ": " & ex.Message, False)
            Return New DataSet
        End Try
        Dim Sheet As NPOI.SS.UserModel.ISheet
        If Trim(Hoja) = "" Then
            If Libro.NumberOfSheets = 0 Then Return Nothing
            Sheet = Libro.GetSheetAt(0)
        Else
            Sheet = Libro.GetSheet(Hoja)
            If Sheet Is Nothing Then Return Nothing
        End If

        Dim Primera As Integer = Sheet.FirstRowNum
        Dim Cabecera As NPOI.SS.UserModel.IRow = Sheet.GetRow(Primera)
        Dim Columnas As Integer = 0
        For R As Integer = Primera To Sheet.LastRowNum
            Dim Fila As NPOI.SS.UserModel.IRow = Sheet.GetRow(R)
            If Fila IsNot Nothing AndAlso Fila.LastCellNum > Columnas Then Columnas = Fila.LastCellNum
        Next
        Dim Valores As New List(Of Object())
        For R As Integer = Primera + 1 To Sheet.LastRowNum
            Dim Fila As NPOI.SS.UserModel.IRow = Sheet.GetRow(R)
            Dim Datos_Fila(Columnas - 1) As Object
            For C As Integer = 0 To Columnas - 1
                Datos_Fila(C) = DBNull.Value
                If Fila IsNot Nothing AndAlso Fila.GetCell(C) IsNot Nothing Then Datos_Fila(C) = Valor_Celda(Fila.GetCell(C))
            Next
            Valores.Add(Datos_Fila)
        Next

        Dim Tabla As New DataTable(Sheet.SheetName)
        For C As Integer = 0 To Columnas - 1
            Dim Nombre As String = ""
            If Cabecera IsNot Nothing AndAlso Cabecera.GetCell(C) IsNot Nothing Then Nombre = Trim(Cadena(Valor_Celda(Cabecera.GetCell(C))))
            If Nombre = "" OrElse Tabla.Columns.Contains(Nombre) Then Nombre = "F" & (C + 1)
            Dim Tipo As Type = Nothing
            For Each V As Object() In Valores
                If IsDBNull(V(C)) Then Continue For
                If Tipo Is Nothing Then
                    Tipo = V(C).GetType
                ElseIf Tipo IsNot V(C).GetType Then
                    Tipo = GetType(String)
                    Exit For
                End If
            Next
            If Tipo Is Nothing Then Tipo = GetType(String)
            Tabla.Columns.Add(Nombre, Tipo)
            If Tipo Is GetType(String) Then
                For Each V As Object() In Valores
                    If Not IsDBNull(V(C)) AndAlso Not TypeOf V(C) Is String Then V(C) = CStr(V(C))
                Next
            End If
        Next
        For Each V As Object() In Valores
            Tabla.Rows.Add(V)
        Next
        Dim Ds As New DataSet
        Ds.Tables.Add(Tabla)
        Hay = True
        Return Ds
    End Function

    Private Function Valor_Celda(Celda As NPOI.SS.UserModel.ICell) As Object
        Dim Tipo As NPOI.SS.UserModel.CellType = Celda.CellType
        If Tipo = NPOI.SS.UserModel.CellType.Formula Then Tipo = Celda.CachedFormulaResultType
        Select Case Tipo
            Case NPOI.SS.UserModel.CellType.Numeric
                If NPOI.SS.UserModel.DateUtil.IsCellDateFormatted(Celda) Then Return Celda.DateCellValue
                Return Celda.NumericCellValue
            Case NPOI.SS.UserModel.CellType.String
                Return Celda.StringCellValue
            Case NPOI.SS.UserModel.CellType.Boolean
                Return Celda.BooleanCellValue
            Case Else
                Return DBNull.Value
        End Select
    End Function

End Module
