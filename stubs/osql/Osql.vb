' Stand-in for SQL Server's osql command-line tool (no SQL Server client tools on this machine).
' osql -S server (-E | -U user -P password) [-d database] -i script -o report
' Splits the script on GO lines, sends each batch to the server through SqlClient and writes the messages, row
' counts and result rows that come back to the report (or to the console without -o).

Module Osql

    Private informe As TextWriter
    ''' <summary>The row count of a result set being read: written after its rows.</summary>
    Private cuentaPendiente As String
    Private leyendoFilas As Boolean

    Function Main(args As String()) As Integer
        Dim opciones As New Dictionary(Of Char, String)
        Dim i = 0
        Do While i < args.Length
            Dim a = args(i)
            If a.Length >= 2 AndAlso a(0) = "-"c Then
                Dim valor = a.Substring(2)
                If valor = "" AndAlso a(1) <> "E"c AndAlso i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("-") Then
                    i += 1
                    valor = args(i)
                End If
                opciones(a(1)) = valor
            End If
            i += 1
        Loop
        If Not opciones.ContainsKey("S"c) OrElse Not opciones.ContainsKey("i"c) Then
            Console.Error.WriteLine("uso: osql -S servidor (-E | -U usuario -P contraseña) [-d base] -i script [-o informe]")
            Return 1
        End If

        Dim cadena As New SqlConnectionStringBuilder
        cadena.DataSource = opciones("S"c)
        cadena.InitialCatalog = If(opciones.ContainsKey("d"c), opciones("d"c), "master")
        If opciones.ContainsKey("U"c) Then
            cadena.UserID = opciones("U"c)
            cadena.Password = If(opciones.ContainsKey("P"c), opciones("P"c), "")
        Else
            ' -E: Windows authentication; the server here takes a SQL login under the user's own name.
            cadena.UserID = Environment.UserName
            cadena.Password = ""
        End If
        cadena.Pooling = False

        If opciones.ContainsKey("o"c) Then
            informe = New StreamWriter(Ruta(opciones("o"c)), False, New UTF8Encoding(False))
        Else
            informe = Console.Out
        End If
        Try
            Using cn As New SqlConnection(cadena.ConnectionString)
                AddHandler cn.InfoMessage, Sub(o, e) EscribeErrores(e.Errors)
                Try
                    cn.Open()
                Catch ex As SqlException
                    EscribeErrores(ex.Errors)
                    Return 1
                End Try
                For Each lote In Lotes(File.ReadAllLines(Ruta(opciones("i"c))))
                    Ejecuta(cn, lote)
                Next
            End Using
        Finally
            informe.Flush()
            If opciones.ContainsKey("o"c) Then informe.Close()
        End Try
        Return 0
    End Function

    ''' <summary>The paths come in Windows form; on this machine the separator is /.</summary>
    Private Function Ruta(r As String) As String
        If Path.DirectorySeparatorChar = "/"c Then Return r.Replace("\"c, "/"c)
        Return r
    End Function

    ''' <summary>The batches of a script: the lines between GO lines.</summary>
    Private Function Lotes(lineas As String()) As List(Of String)
        Dim lista As New List(Of String)
        Dim actual As New StringBuilder
        For Each linea In lineas
            If linea.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                If actual.ToString().Trim() <> "" Then lista.Add(actual.ToString())
                actual.Clear()
            Else
                actual.AppendLine(linea)
            End If
        Next
        If actual.ToString().Trim() <> "" Then lista.Add(actual.ToString())
        Return lista
    End Function

    Private Sub Ejecuta(cn As SqlConnection, lote As String)
        Using c As New SqlCommand(lote, cn)
            c.CommandTimeout = 0
            AddHandler c.StatementCompleted, Sub(o, e)
                                                  Dim cuenta = "(" & e.RecordCount & " filas afectadas)"
                                                  If leyendoFilas Then cuentaPendiente = cuenta Else informe.WriteLine(cuenta)
                                              End Sub
            Try
                Using rd = c.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then
                            leyendoFilas = True
                            cuentaPendiente = Nothing
                            EscribeFilas(rd)
                            leyendoFilas = False
                            If cuentaPendiente IsNot Nothing Then informe.WriteLine(cuentaPendiente)
                        End If
                    Loop While rd.NextResult()
                End Using
            Catch ex As SqlException
                EscribeErrores(ex.Errors)
            End Try
        End Using
    End Sub

    Private Sub EscribeFilas(rd As SqlDataReader)
        Dim filas As New List(Of String())
        Dim nombres(rd.FieldCount - 1) As String
        For k = 0 To rd.FieldCount - 1
            nombres(k) = rd.GetName(k)
        Next
        filas.Add(nombres)
        Do While rd.Read()
            Dim f(rd.FieldCount - 1) As String
            For k = 0 To rd.FieldCount - 1
                f(k) = If(rd.IsDBNull(k), "NULL", Convert.ToString(rd.GetValue(k)))
            Next
            filas.Add(f)
        Loop
        Dim anchos(rd.FieldCount - 1) As Integer
        For Each f In filas
            For k = 0 To f.Length - 1
                anchos(k) = Math.Max(anchos(k), f(k).Length)
            Next
        Next
        For n = 0 To filas.Count - 1
            informe.WriteLine(" " & String.Join(" ", filas(n).Select(Function(v, k) v.PadRight(anchos(k)))))
            If n = 0 Then informe.WriteLine(" " & String.Join(" ", anchos.Select(Function(w) New String("-"c, w))))
        Next
        informe.WriteLine()
    End Sub

    Private Sub EscribeErrores(errores As SqlErrorCollection)
        For Each e As SqlError In errores
            If e.Class > 0 Then
                informe.WriteLine("Msg " & e.Number & ", Level " & e.Class & ", State " & e.State & ", Server " & e.Server & ", Line " & e.LineNumber)
            End If
            informe.WriteLine(e.Message)
        Next
    End Sub

End Module
