''' <summary>
''' The control classes as the screens use them: a list built like FR_MANT builds its main list,
''' painted, with FormatGridRow colouring its cells from the screen's COLOR-GRID rules; and the
''' start form's designer resources.
''' </summary>
Public Class ControlesTests

    Private Const Privado As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

    ' The brush each painted cell came with and the one it was painted with, by "row,column".
    Private ReadOnly Antes As New Dictionary(Of String, Drawing.Brush)
    Private ReadOnly Despues As New Dictionary(Of String, Drawing.Brush)

    ''' <summary>
    ''' Builds screen Panta's main list the way FR_MANT_Load does (one FormattableTextBoxColumn per
    ''' column with FormatGridRow on SetCellFormat, ESTADOLG as a DataGridImageColumn), with rows
    ''' (CODCLI, NOMCLI, IMPORTE, ESTADOLG), sets the screen's colour rules and paints the list.
    ''' </summary>
    Private Function Pinta_Lista(ByVal Panta As FR_MANT, ByVal Reglas As String, ByVal Fila_Actual As Integer, ByVal Filas As Object()()) As Drawing.Bitmap
        Dim Tabla As New DataTable("Table")
        Tabla.Columns.Add("CODCLI")
        Tabla.Columns.Add("NOMCLI")
        Tabla.Columns.Add("IMPORTE", GetType(Double))
        Tabla.Columns.Add("ESTADOLG", GetType(Byte()))
        For Each Fila In Filas
            Tabla.Rows.Add(Fila)
        Next
        Dim Ds As New DataSet
        Ds.Tables.Add(Tabla)

        Dim Lista As New MiDataGrid
        Lista.Nombre = "LISTA"
        Lista.ReadOnly = True
        Lista.Size = New Drawing.Size(500, 200)
        Dim TS As New DataGridTableStyle
        TS.MappingName = "Table"
        Dim Formato As Reflection.MethodInfo = GetType(FR_MANT).GetMethod("FormatGridRow", Privado)
        For Each Nombre In New String() {"CODCLI", "NOMCLI", "IMPORTE"}
            Dim Col As New FormattableTextBoxColumn
            Col.NombreGrid = "LISTA"
            Col.MappingName = Nombre
            Col.Width = 100
            AddHandler Col.SetCellFormat, Sub(s, e) Antes(e.Row & "," & e.Column) = e.BackBrush
            AddHandler Col.SetCellFormat, CType([Delegate].CreateDelegate(GetType(FormattableTextBoxColumn.SetCellFormatEventHandler), Panta, Formato), FormattableTextBoxColumn.SetCellFormatEventHandler)
            AddHandler Col.SetCellFormat, Sub(s, e) Despues(e.Row & "," & e.Column) = e.BackBrush
            TS.GridColumnStyles.Add(Col)
        Next
        Dim Estado As New DataGridImageColumn
        Estado.CenterImage = False
        Estado.Width = 40
        Estado.MappingName = "ESTADOLG"
        TS.GridColumnStyles.Add(Estado)
        TS.PreferredRowHeight = 20
        Lista.TableStyles.Add(TS)

        GetType(FR_MANT).GetField("Lista", Privado).SetValue(Panta, Lista)
        GetType(FR_MANT).GetField("Pantalla", Privado).SetValue(Panta, "U-PRUEBA")
        GetType(FR_MANT).GetField("Colores_Listas", Privado).SetValue(Panta, Reglas)

        Dim Marco As New Form
        Marco.ClientSize = New Drawing.Size(520, 220)
        Marco.Controls.Add(Lista)
        Marco.Show()
        Lista.SetDataBinding(Ds, "Table")
        Lista.CurrentRowIndex = Fila_Actual
        Application.DoEvents()
        Antes.Clear()
        Despues.Clear()
        Dim Imagen As New Drawing.Bitmap(Lista.Width, Lista.Height)
        Lista.DrawToBitmap(Imagen, New Drawing.Rectangle(0, 0, Lista.Width, Lista.Height))
        Marco.Close()
        Return Imagen
    End Function

    Private Function Coloreada(ByVal Fila As Integer, ByVal Columna As Integer) As Boolean
        Dim Clave As String = Fila & "," & Columna
        Assert.True(Despues.ContainsKey(Clave), "celda " & Clave & " no pintada")
        Return Despues(Clave) IsNot Antes(Clave)
    End Function

    Private Shared Function Png(ByVal Tono As Drawing.Color) As Byte()
        Dim Imagen As New Drawing.Bitmap(8, 8)
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(Imagen)
            g.Clear(Tono)
        End Using
        Dim Ms As New MemoryStream
        Imagen.Save(Ms, Drawing.Imaging.ImageFormat.Png)
        Return Ms.ToArray()
    End Function

    <Fact>
    Public Sub Lista_Colorea_Filas_Que_Cumplen_La_Regla_Menos_La_Actual()
        Using Panta As New FR_MANT
            ' Rows whose IMPORTE (column 2) is above 100 are coloured; the current row (1) is not.
            Dim Imagen As Drawing.Bitmap = Pinta_Lista(Panta, "(LISTA|!X-COL02|>|100|FIL-802)", 1, New Object()() {
                New Object() {"C1", "Uno", 50.0, Png(Drawing.Color.Red)},
                New Object() {"C2", "Dos", 150.0, DBNull.Value},
                New Object() {"C3", "Tres", 250.0, DBNull.Value}})
            For Columna = 0 To 2
                Assert.False(Coloreada(0, Columna))
                Assert.False(Coloreada(1, Columna))
                Assert.True(Coloreada(2, Columna))
            Next
            ' The column paints the cell with the brush the rule gave it.
            Dim Lista As MiDataGrid = GetType(FR_MANT).GetField("Lista", Privado).GetValue(Panta)
            Dim Celda As Drawing.Rectangle = Lista.GetCellBounds(2, 0)
            Dim Pincel = TryCast(Despues("2,0"), Drawing.SolidBrush)
            If Pincel IsNot Nothing Then Assert.Equal(Pincel.Color.ToArgb(), Imagen.GetPixel(Celda.Right - 3, Celda.Top + Celda.Height \ 2).ToArgb())
            ' ESTADOLG shows the row's image; a row without one shows none.
            Dim Img0 As Drawing.Rectangle = Lista.GetCellBounds(0, 3)
            Dim Img1 As Drawing.Rectangle = Lista.GetCellBounds(1, 3)
            Assert.Equal(Drawing.Color.Red.ToArgb(), Imagen.GetPixel(Img0.X + Img0.Width \ 2, Img0.Y + Img0.Height \ 2).ToArgb())
            Assert.NotEqual(Drawing.Color.Red.ToArgb(), Imagen.GetPixel(Img1.X + Img1.Width \ 2, Img1.Y + Img1.Height \ 2).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub Lista_Colorea_Una_Celda_Con_Texto_Y_Solo_Su_Lista()
        Using Panta As New FR_MANT
            ' COL-01 colours column 1 of the row whose CODCLI is C2; a rule for another grid is not
            ' applied to the list.
            Pinta_Lista(Panta, "(LISTA|!X-COL00|=|C2|COL-01-803)(OTRA|!X-COL00|=|C3|FIL-804)", 0, New Object()() {
                New Object() {"C1", "Uno", 50.0, DBNull.Value},
                New Object() {"C2", "Dos", 150.0, DBNull.Value},
                New Object() {"C3", "Tres", 250.0, DBNull.Value}})
            For Fila = 0 To 2
                For Columna = 0 To 2
                    Assert.Equal(Fila = 1 And Columna = 1, Coloreada(Fila, Columna))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Lista_Pinta_Una_Regla_Con_Columna_Mal_Escrita()
        Using Panta As New FR_MANT
            ' A column written with one digit is no token: it stays as text, while the rule's
            ' other token takes the cell's value; column 1 differs from it in every row.
            Pinta_Lista(Panta, "(LISTA|!X-COL01|<>|!X-COL1|COL-01-803)", 0, New Object()() {
                New Object() {"C1", "Uno", 50.0, DBNull.Value},
                New Object() {"C2", "Dos", 150.0, DBNull.Value}})
            For Fila = 0 To 1
                For Columna = 0 To 2
                    Assert.Equal(Columna = 1, Coloreada(Fila, Columna))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Inicio_Carga_Sus_Recursos()
        Using Inicio As New FR_INICIO
            Dim Iconos As ImageList = GetType(FR_INICIO).GetProperty("Iconos", Privado).GetValue(Inicio)
            Assert.Equal(19, Iconos.Images.Count)
            For Each Nombre In New String() {"AZAbajo", "AZArriba", "AZDerecha", "AZIzquierda", "Izquierda", "AZBorra"}
                Assert.NotNull(CType(GetType(FR_INICIO).GetProperty(Nombre, Privado).GetValue(Inicio), Button).Image)
            Next
        End Using
    End Sub

End Class
