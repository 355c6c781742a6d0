' Stand-in for Gma.QrCodeNet.Encoding.Windows.Forms.QrCodeImgControl, which no package serves: the
' text set in it comes out as the image of its QR code (error correction level M, four-module
' quiet zone, four pixels a module), drawn from QRCoder's code matrix.
Imports System.Drawing
Imports QRCoder

Namespace Windows.Forms

    Public Class QrCodeImgControl
        Implements IDisposable

        Private Const PIXELES_MODULO As Integer = 4

        Private _Text As String = ""
        Private _Image As Global.System.Drawing.Image

        Public Property Text As String
            Get
                Return _Text
            End Get
            Set(value As String)
                _Text = If(value, "")
                _Image = Dibuja(_Text)
            End Set
        End Property

        Public ReadOnly Property Image As Global.System.Drawing.Image
            Get
                Return _Image
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Image IsNot Nothing Then _Image.Dispose()
        End Sub

        Private Shared Function Dibuja(Texto As String) As Bitmap
            Dim Matriz = New QRCodeGenerator().CreateQrCode(Texto, QRCodeGenerator.ECCLevel.M).ModuleMatrix
            Dim Lado As Integer = Matriz.Count * PIXELES_MODULO
            Dim Imagen As New Bitmap(Lado, Lado)
            Using g = Graphics.FromImage(Imagen)
                g.Clear(Color.White)
                For Fila = 0 To Matriz.Count - 1
                    For Columna = 0 To Matriz.Count - 1
                        If Matriz(Fila)(Columna) Then g.FillRectangle(Brushes.Black, Columna * PIXELES_MODULO, Fila * PIXELES_MODULO, PIXELES_MODULO, PIXELES_MODULO)
                    Next
                Next
            End Using
            Return Imagen
        End Function
    End Class

End Namespace
