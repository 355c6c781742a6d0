' Stand-in for Microsoft SQL Server (no SQL Server runs on this machine).
' The contract between the TDS front end (Tds*.vb: the network side that Mono's System.Data.SqlClient
' talks to) and the T-SQL engine (Motor*.vb: runs what the program sends on SQLite, one file per catalog).

''' <summary>One client connection. The front end fills the login fields; the engine keeps its own state in Estado.</summary>
Public Class Sesion
    Public Catalogo As String = "master"
    Public Usuario As String = ""
    Public Estacion As String = ""
    Public Idioma As String = ""
    Public EnTransaccion As Boolean
    Public Estado As Object
End Class

''' <summary>A parameter of an RPC call (sp_executesql or a stored procedure).</summary>
Public Class ParametroSql
    ''' <summary>The name with its @, as the client sent it (match without regard to case).</summary>
    Public Nombre As String
    ''' <summary>DBNull.Value for NULL; else String, Integer, Long, Short, Byte, Decimal, Double, Single, DateTime, Boolean or Byte().</summary>
    Public Valor As Object
    ''' <summary>The SQL Server type name: nvarchar, varchar, int, smallint, tinyint, bigint, datetime, decimal, float, bit, varbinary, image ...</summary>
    Public TipoSql As String
    Public Longitud As Integer
    Public Precision As Byte
    Public Escala As Byte
    ''' <summary>An OUTPUT parameter: the engine leaves its new value in Valor.</summary>
    Public Salida As Boolean
End Class

Public Class ColumnaSql
    Public Nombre As String
    ''' <summary>The .NET type of the values: String, Integer, Long, Short, Byte, Decimal, Double, DateTime, Boolean or Byte().</summary>
    Public Tipo As Type
    ''' <summary>Largest length for strings and binary; 0 when not known.</summary>
    Public Longitud As Integer
    Public Precision As Byte
    Public Escala As Byte
End Class

Public Class ErrorSql
    Public Numero As Integer
    Public Estado As Byte = 1
    Public Severidad As Byte = 16
    Public Texto As String
    Public Procedimiento As String = ""
    Public Linea As Integer = 1
End Class

''' <summary>One item of the answer, in the order the client must see them.</summary>
Public Class ResultadoSql
    ''' <summary>A result set when not Nothing (then Filas holds its rows).</summary>
    Public Columnas As List(Of ColumnaSql)
    Public Filas As List(Of Object())
    ''' <summary>The count for DONE: rows read or written by one statement; -1 when there is none.</summary>
    Public FilasAfectadas As Integer = -1
    ''' <summary>An error (Severidad above 10) or an informational message.</summary>
    Public Mensaje As ErrorSql
End Class
