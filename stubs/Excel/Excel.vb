' Stand-in for the Excel automation library (Microsoft.Office.Interop.Excel), which needs Excel
' itself: only the members FR_MANT's data-collector export calls. The workbooks are real ones,
' written and read through ClosedXML in the Office Open XML format whatever the file's extension.
' Excel's window is not reproduced: Visible is kept and shows nothing.
Imports ClosedXML.Excel

Public Class Application
    Private ReadOnly _Workbooks As Workbooks
    Friend LibroActivo As Workbook

    Public Sub New()
        _Workbooks = New Workbooks(Me)
    End Sub

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return _Workbooks
        End Get
    End Property

    ' The cells of the active workbook's active sheet.
    Public ReadOnly Property Cells As Range
        Get
            If LibroActivo Is Nothing Then Throw New InvalidOperationException("No workbook is open")
            Return New Range(LibroActivo.Hoja.Hoja)
        End Get
    End Property

    Public Property Visible As Boolean
End Class

Public Class Workbooks
    Private ReadOnly Aplicacion As Application

    Friend Sub New(Aplicacion As Application)
        Me.Aplicacion = Aplicacion
    End Sub

    Public Function Add() As Workbook
        Dim Libro As New XLWorkbook()
        Libro.Worksheets.Add("Hoja1")
        Return Activa(New Workbook(Libro))
    End Function

    Public Function Open(Filename As String) As Workbook
        Using Fichero As New FileStream(Filename, FileMode.Open, FileAccess.Read)
            Return Activa(New Workbook(New XLWorkbook(Fichero)))
        End Using
    End Function

    Private Function Activa(Libro As Workbook) As Workbook
        Aplicacion.LibroActivo = Libro
        Return Libro
    End Function
End Class

Public Class Workbook
    Private ReadOnly Libro As XLWorkbook
    Friend ReadOnly Hoja As Worksheet

    Friend Sub New(Libro As XLWorkbook)
        Me.Libro = Libro
        Hoja = New Worksheet(Libro.Worksheets.First())
    End Sub

    Public ReadOnly Property ActiveSheet As Object
        Get
            Return Hoja
        End Get
    End Property

    Public Sub SaveAs(Filename As String)
        Using Fichero As New FileStream(Filename, FileMode.Create, FileAccess.Write)
            Libro.SaveAs(Fichero)
        End Using
    End Sub
End Class

Public Class Worksheet
    Friend ReadOnly Hoja As IXLWorksheet

    Friend Sub New(Hoja As IXLWorksheet)
        Me.Hoja = Hoja
    End Sub
End Class

Public Class Range
    Private ReadOnly Hoja As IXLWorksheet

    Friend Sub New(Hoja As IXLWorksheet)
        Me.Hoja = Hoja
    End Sub

    Default Public WriteOnly Property Item(RowIndex As Object, ColumnIndex As Object) As Object
        Set(value As Object)
            Hoja.Cell(CInt(RowIndex), CInt(ColumnIndex)).Value = XLCellValue.FromObject(value)
        End Set
    End Property
End Class
