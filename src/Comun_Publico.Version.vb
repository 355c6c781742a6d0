Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Module Comun_Publico

    ''' <summary>True while Check_Version runs the upgrade steps: Sql then lets a read-only user's writes through.</summary>
    Public Comprobando_Version As Boolean

    ''' <summary>Set once the development warning about a production server has been given for this company.</summary>
    Public Es_EmpresaOK As Boolean

    ''' <summary>
    ''' Adapts one statement of the upgrade steps to the engine in use. The steps write their DDL once
    ''' for both engines, in a mix of Access and SQL Server spellings. On SQL Server: MEMO becomes TEXT,
    ''' OLEOBJECT becomes IMAGE, DOUBLE becomes FLOAT, DATE becomes DATETIME and a DECIMAL without
    ''' precision becomes DECIMAL(19,6), the type the program keeps amounts in (Version8 converts to it).
    ''' On Access: TEXT becomes MEMO, SMALLDATETIME becomes DATETIME, a bare DECIMAL becomes DOUBLE and
    ''' the clauses Jet does not know (WITH NOCHECK, CLUSTERED, ON [PRIMARY]) are left out. Only type
    ''' names that follow a column name are changed, and quoted literals are never touched.
    ''' </summary>
    Public Function Arregla_Sql(ByVal Sentencia As String) As String
        Dim Partes() As String
        Dim i As Integer
        If Sentencia Is Nothing Then Return ""
        ' Split on the quote: even pieces lie outside literals, odd pieces inside them.
        Partes = Split(Sentencia, "'")
        For i = 0 To UBound(Partes) Step 2
            Partes(i) = Arregla_Tipos(Partes(i))
        Next
        Return Join(Partes, "'")
    End Function

    Private Function Arregla_Tipos(ByVal Texto As String) As String
        If SqlServer Then
            Texto = Cambia_Tipo(Texto, "MEMO", "TEXT", False)
            Texto = Cambia_Tipo(Texto, "OLEOBJECT", "IMAGE", False)
            Texto = Cambia_Tipo(Texto, "DOUBLE", "FLOAT", False)
            Texto = Cambia_Tipo(Texto, "DATE", "DATETIME", False)
            Texto = Cambia_Tipo(Texto, "DECIMAL", "DECIMAL(19,6)", True)
        Else
            Texto = Cambia_Tipo(Texto, "TEXT", "MEMO", False)
            Texto = Cambia_Tipo(Texto, "SMALLDATETIME", "DATETIME", False)
            Texto = Cambia_Tipo(Texto, "DECIMAL", "DOUBLE", True)
            Texto = Regex.Replace(Texto, "\s+WITH\s+NOCHECK\b", "", RegexOptions.IgnoreCase)
            Texto = Regex.Replace(Texto, "\s+(NON)?CLUSTERED\b", "", RegexOptions.IgnoreCase)
            Texto = Regex.Replace(Texto, "\s+ON\s+\[PRIMARY\]", "", RegexOptions.IgnoreCase)
        End If
        Return Texto
    End Function

    ''' <summary>
    ''' Replaces the type name Tipo, bare or in brackets, where it follows a column name; with
    ''' Sin_Precision only where no "(precision, scale)" follows it.
    ''' </summary>
    Private Function Cambia_Tipo(ByVal Texto As String, ByVal Tipo As String, ByVal Nuevo As String, ByVal Sin_Precision As Boolean) As String
        Dim Patron As String = "(?<=[A-Za-z0-9_\]]\s+)(?:\[" & Tipo & "\]|" & Tipo & ")(?![A-Za-z0-9_\]]" & If(Sin_Precision, "|\s*\(", "") & ")"
        Return Regex.Replace(Texto, Patron, Nuevo, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>The server behind the connection string ("" for the company's) is SQL Server 2005 or later.</summary>
    Public Function Sql2005(ByVal ConnStr As String) As Boolean
        Return Version_Servidor(ConnStr) >= 9
    End Function

    ''' <summary>The server is of the SQL Server 2008 family (2008 and 2008 R2, major version 10).</summary>
    Public Function Sql2008(ByVal ConnStr As String) As Boolean
        Return Version_Servidor(ConnStr) = 10
    End Function

    ''' <summary>The server is SQL Server 2017 or later, which restores the newer template.</summary>
    Public Function Sql2017(ByVal ConnStr As String) As Boolean
        Return Version_Servidor(ConnStr) >= 14
    End Function

    ''' <summary>The major version the server reports when the connection opens; 0 when it can't be reached.</summary>
    Private Function Version_Servidor(ByVal ConnStr As String) As Integer
        If ConnStr = "" Then ConnStr = Genera_Cnn("", "")
        Try
            Using Cn As New SqlConnection(ConnStr)
                Cn.Open()
                Return CInt(Val(Cn.ServerVersion))
            End Using
        Catch ex As Exception
            Depura("Versión del servidor: " & ex.Message, False)
            Return 0
        End Try
    End Function

End Module
