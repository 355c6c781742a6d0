' Stand-in for Microsoft SQL Server: reads the fields of one TDS request message (little-endian, UCS-2 text).

Friend Class TdsLector
    Public ReadOnly Datos As Byte()
    Public Pos As Integer

    Public Sub New(datos As Byte())
        Me.Datos = datos
    End Sub

    Public ReadOnly Property Quedan As Integer
        Get
            Return Datos.Length - Pos
        End Get
    End Property

    Public Function Byte1() As Byte
        Pos += 1
        Return Datos(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Datos, Pos - 2)
    End Function

    Public Function Int4() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Datos, Pos - 4)
    End Function

    Public Function Int8() As Long
        Pos += 8
        Return BitConverter.ToInt64(Datos, Pos - 8)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Datos, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Function Unicode(caracteres As Integer) As String
        Pos += caracteres * 2
        Return Encoding.Unicode.GetString(Datos, Pos - caracteres * 2, caracteres * 2)
    End Function

    ''' <summary>B_VARCHAR: a one-byte character count and the text.</summary>
    Public Function BVarchar() As String
        Return Unicode(Byte1())
    End Function

    ''' <summary>ALL_HEADERS at the start of a batch, RPC or transaction request: returns the transaction descriptor (0 when none).</summary>
    Public Function Cabeceras() As Long
        Dim descriptor As Long
        If Quedan < 4 Then Return 0
        Dim inicio = Pos
        Dim total = Int4()
        If total < 4 OrElse total > Datos.Length - inicio Then
            Pos = inicio
            Return 0
        End If
        Do While Pos < inicio + total
            Dim cabecera = Pos
            Dim largo = Int4()
            If U16() = 2 Then descriptor = Int8()
            Pos = cabecera + largo
        Loop
        Pos = inicio + total
        Return descriptor
    End Function
End Class
