' Runs a query on the given connection string and returns the first field of the first row, or
' Nothing when there is no row or the field is null. When Haz_Susti_Tablas is True, the query
' first goes through Sustituye_Tablas.
Imports System.Data.SqlClient

Partial Module Datos

    Public Function Sql_Sel_Dr_CnnStr(Query As String, ConnStr As String) As String

        'Ejecuta una instruccion Select y devuelve el primer campo del primer registro

        Dim cmd As SqlCommand
        Dim OdrS As SqlDataReader
        Dim cnn As SqlConnection

        ' Double quotes become single quotes, the SQL string delimiter.
        Query = Replace(Query, """", "'")

        If Haz_Susti_Tablas = True Then
            Query = Sustituye_Tablas(Query)
        End If

        Sql_Sel_Dr_CnnStr = Nothing

        cnn = New SqlConnection(ConnStr)
        OdrS = Nothing

        cmd = New SqlCommand(Query, cnn)
        cnn.Open()

        Try
            OdrS = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If OdrS.Read Then
                If Not (OdrS.Item(0) Is System.DBNull.Value) Then Sql_Sel_Dr_CnnStr = OdrS.Item(0)
            End If

            OdrS.Close()
        Catch e As Exception
            ' Shows the error, closes the connection, then rethrows to the caller.
            MsgBox(e.ToString)
            cnn.Close()
            Throw
        End Try

        cnn.Close()

    End Function

End Module
