' Runs batches of SQL against SQL Server. The batches come either from a script file or from one
' string, and are split at lines holding GO. Each batch is sent with ExecuteNonQuery over a single
' connection. Both routines use the shared ConexionSQL connection string when ConnStr is empty,
' and reopen the connection if it closes between batches. They retry a failed batch when the
' exception text reports a timeout, a transport or network fault, or a deadlock. Any other failure
' shows a message box and moves on to the next batch.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Exception
Imports Microsoft.Win32

Partial Module Datos

#Region "EJECUTA UN script DE INSTRUCCIONES SQL EN UN FICHERO"
    Sub Ejecuta_Fichero_Sql(ByVal Fichero As String, ByVal IdPanta As Short, ByVal GeneraInforme As Boolean, ByVal ConnStr As String)
        Dim Instruccion, Linea As String
        Dim mConexion As SqlClient.SqlConnection

        If ConnStr = "" Then
            mConexion = New SqlClient.SqlConnection(ConexionSQL.ConnectionString)
        Else
            mConexion = New SqlClient.SqlConnection(ConnStr)
        End If
        If GeneraInforme Then Informe("EJECUCIÓN DE " & Fichero, True, True)
        Try
            mConexion.Open()
            Instruccion = ""
            ' The script is read through file number 1, so that number must not already be open
            ' elsewhere, or FileOpen raises an error.
            FileOpen(1, Fichero, OpenMode.Input)
            Do While Not EOF(1)
                Linea = LineInput(1)
                ' A script may end without a closing GO. The last line is appended here and Linea
                ' is turned into GO so the pending batch still runs. Otherwise only an exact,
                ' case-sensitive GO line with no spaces ends a batch.
                If EOF(1) And Linea <> "GO" Then
                    If Mid(Linea, 1, 2) <> "--" Then Instruccion = Instruccion & Linea & vbCr
                    If Trim(Replace(Instruccion, vbCr, "")) <> "" Then Linea = "GO"
                End If
                ' Si es el final, Ejecuta la instrucción
                If Linea = "GO" Then
                    ' Every occurrence of EMPRESA in the batch, including inside string literals,
                    ' becomes Glo_Catalogo.
                    Instruccion = Replace(Instruccion, "EMPRESA", Glo_Catalogo)
                    ' Declared with an initializer inside the loop, so each batch starts counting
                    ' failures from zero.
                    Dim Intento As Short = 0
                    Do
                        Try
                            If mConexion.State = ConnectionState.Closed Then mConexion.Open()
                            ' Shows the running batch on form IdPanta; DoEvents lets the form
                            ' repaint before the blocking call.
                            Forms(IdPanta).Panta.Msg1.Text = Instruccion
                            System.Windows.Forms.Application.DoEvents()
                            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                            Dim Cmd As SqlClient.SqlCommand
                            Cmd = New SqlClient.SqlCommand(Instruccion, mConexion)
                            Cmd.ExecuteNonQuery()
                            Exit Do
                        Catch ex As Exception
                            Intento = Intento + 1
                            ' Failures are classified by searching the exception text for Spanish
                            ' message fragments. Timeout, transport and network errors retry at
                            ' once while Intento < 5, which allows up to four retries; the fifth
                            ' failure falls to the Else branch. A deadlock waits through
                            ' Retardo(5, False) and retries up to fourteen times.
                            If InStr(ex.ToString, "tiempo de espera") > 0 And Intento < 5 Then
                                ' timeout
                            ElseIf InStr(ex.ToString, "en el nivel del transporte") > 0 And Intento < 5 Then
                                ' connection closed
                            ElseIf InStr(ex.ToString, "relacionado con la red") > 0 And Intento < 5 Then
                                ' connection closed
                            ElseIf InStr(ex.ToString, "interbloqueo") > 0 And Intento < 15 Then
                                Retardo(5, False)
                            Else
                                ' Any other or exhausted failure is written to the report and
                                ' shown, then the loop exits. The script is not aborted, and the
                                ' next batch still runs.
                                If GeneraInforme Then
                                    Informe(" ", False, True)
                                    Informe(ex.ToString & vbCrLf & "Error en la instrucción " & vbCrLf & Instruccion, False, True)
                                End If
                                MsgBox("AVISO: Ejecute la instrucción desde el analizador de consultas" & vbCr & ex.ToString & vbCr & "Error en la instrucción " & vbCr & Instruccion, MsgBoxStyle.Critical, "Error en la instrucción " & Datos_Catalogo_Usuario())
                                If Glo_Desarrollo Then
                                    If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, Nothing) Then
                                        _DepuraParada = ""
                                    End If
                                End If
                                Exit Do
                            End If
                        End Try
                    Loop
                    ' Cleared so the next batch does not include this one's text.
                    Instruccion = ""
                Else
                    If Mid(Linea, 1, 2) <> "--" Then
                        Instruccion = Instruccion & Linea & vbCr
                    End If
                End If
            Loop
        Catch except As Exception
            ' Reached when the connection or the file cannot be opened, or another error escapes
            ' the retry loop; any batches still unread are skipped.
            MsgBox(except.ToString, MsgBoxStyle.Critical, "No se ha podido abrir la base de datos")
        Finally
            ' Runs on every path, so the file number and the connection are released even after an
            ' error.
            FileClose(1)
            mConexion.Close()
        End Try
        If GeneraInforme Then
            ' Opens the report built by Informe in Notepad once all batches have run.
            Shell("NOTEPAD " & WsofysPath + "\INFORME.TXT", AppWinStyle.MaximizedFocus)
        End If
    End Sub
#End Region

#Region "EJECUTA UNA LISTA DE INSTRUCCIONES SQL"

    Sub Ejecuta_Instrucciones_Sql(ByVal Instrucciones As String, Optional ByVal ConnStr As String = "")
        Dim Arraysql(), Linea As String
        ' Intento is reset for each statement, so the retry limits below count failures per
        ' statement.
        Dim Intento As Short
        Dim mConexion As SqlClient.SqlConnection

        ' An empty input does nothing and never opens a connection.
        If Nada(Instrucciones, False) Then Exit Sub

        If ConnStr = "" Then
            mConexion = New SqlClient.SqlConnection(ConexionSQL.ConnectionString)
        Else
            mConexion = New SqlClient.SqlConnection(ConnStr)
        End If

        Linea = ""
        ' Slot 0 stays empty; batches are stored from index 1, which is why the execution loop
        ' starts at 1.
        ReDim Arraysql(0)
        Dim BalanceoBloque As Boolean

        For I As Integer = 1 To Len(Instrucciones)
            ' Batches are cut at a carriage return. Take "SELECT 1" & vbCrLf & "GO" & vbCr: at the
            ' second vbCr, Linea ends in vbLf & "GO". Its last four characters (vbCr, vbLf, G, O)
            ' are removed, "SELECT 1" is stored, and the current vbCr is not carried into the next
            ' batch.
            If Mid(Instrucciones, I, 1) = vbCr Then
                If Len(Linea) > 1 Then
                    BalanceoBloque = False
                    If Mid(Linea, Len(Linea) - 1, 2) = "GO" Then
                        If Len(Linea) > 4 Then
                            ' si es un bloque multilinea entonces cortar las instrucciones
                            If (Mid(Linea, Len(Linea) - 2, 1) = " ") Or (Mid(Linea, Len(Linea) - 2, 1) = vbLf) Then
                                BalanceoBloque = True
                            Else
                                BalanceoBloque = False
                            End If
                            If BalanceoBloque = True Then
                                Linea = Mid(Linea, 1, Len(Linea) - 4)
                                ReDim Preserve Arraysql(UBound(Arraysql) + 1)
                                Arraysql(UBound(Arraysql)) = Linea
                                Linea = ""
                            End If
                        ElseIf Replace(Linea, " ", "") = vbLf & "GO" Or Replace(Linea, " ", "") = "GO" Then
                            Linea = ""
                        End If
                    End If
                    If Not BalanceoBloque Then
                        Linea = Linea & Mid(Instrucciones, I, 1)
                    End If
                Else
                    Linea = Linea & Mid(Instrucciones, I, 1)
                End If
            Else
                Linea = Linea & Mid(Instrucciones, I, 1)
            End If
        Next I

        ' Text after the last carriage return gets the same GO handling, so a string ending in GO
        ' without a trailing vbCr still yields a clean final batch.
        If Not Nada(Linea, False) And Len(Linea) > 1 Then
            If Mid(Linea, Len(Linea) - 1, 2) = "GO" Then
                If Len(Linea) >= 4 AndAlso (Mid(Linea, Len(Linea) - 2, 1) = " " Or Mid(Linea, Len(Linea) - 2, 1) = vbLf) Then
                    Linea = Mid(Linea, 1, Len(Linea) - 4)
                ElseIf Replace(Linea, " ", "") = vbLf & "GO" Or Replace(Linea, " ", "") = "GO" Then
                    Linea = ""
                End If
            End If
            If Linea <> "" Then
                ReDim Preserve Arraysql(UBound(Arraysql) + 1)
                Arraysql(UBound(Arraysql)) = Linea
            End If
        End If
        Try
            mConexion.Open()
            For I As Integer = 1 To UBound(Arraysql)
                ' A statement holding double quotes but neither INSERT nor UPDATE has all of its
                ' double quotes turned into single quotes. INSERT and UPDATE statements are
                ' converted only when their values appear wrapped in double quotes, as in ("…") or
                ' = "…".
                If (InStr(Arraysql(I), """") And InStr(Arraysql(I), "INSERT") = 0 And InStr(Arraysql(I), "UPDATE") = 0) Then
                    Arraysql(I) = Replace(Arraysql(I), """", "'")
                ElseIf InStr(Arraysql(I), "('") = 0 And InStr(Arraysql(I), "')") > 0 And (InStr(Arraysql(I), "(""") > 0 Or InStr(Arraysql(I), """)") > 0) And InStr(Arraysql(I), "INSERT ") > 0 Or (InStr(Arraysql(I), " = """) > 0 Or InStr(Arraysql(I), "=""") > 0) And (InStr(Arraysql(I), "UPDATE") > 0 Or InStr(Arraysql(I), "INSERT") > 0) Then
                    Arraysql(I) = Replace(Arraysql(I), """", "'")
                End If
                ' Runs after the quote conversion, so a double quote produced from #d# survives
                ' into the command text.
                If InStr(Arraysql(I), "#") > 0 Then
                    Arraysql(I) = Replace(Arraysql(I), "#s#", "'")
                    Arraysql(I) = Replace(Arraysql(I), "#d#", """")
                End If
                Depura("AccesoDatos: " & Arraysql(I), False)
                Intento = 0
                Do
                    Try

                        If mConexion.State = ConnectionState.Closed Then mConexion.Open()
                        Dim Cmd As SqlClient.SqlCommand
                        Cmd = New SqlClient.SqlCommand(Arraysql(I), mConexion)
                        ' Zero removes the ADO.NET command time limit, so a long batch waits for
                        ' completion instead of timing out.
                        Cmd.CommandTimeout = 0
                        Cmd.ExecuteNonQuery()
                        Exit Do
                    Catch ex As Exception
                        Intento = Intento + 1
                        ' Same classification and retry limits as in Ejecuta_Fichero_Sql. A
                        ' failure that is not retried is only shown in a message box, and
                        ' execution moves to the next statement.
                        If InStr(ex.ToString, "tiempo de espera") > 0 And Intento < 5 Then
                            ' timeout
                        ElseIf InStr(ex.ToString, "en el nivel del transporte") > 0 And Intento < 5 Then
                            ' connection closed
                        ElseIf InStr(ex.ToString, "relacionado con la red") > 0 And Intento < 5 Then
                            ' connection closed
                        ElseIf InStr(ex.ToString, "interbloqueo") > 0 And Intento < 15 Then
                            Retardo(5, False)
                        Else
                            MsgBox("AVISO: Ejecute la instrucción desde el analizador de consultas " & Datos_Catalogo_Usuario() & vbCr & ex.ToString & vbCr & "Error en la instrucción " & vbCr & Arraysql(I), MsgBoxStyle.Critical, "Error en la instrucción " & Datos_Catalogo_Usuario())
                            Exit Do
                        End If
                    End Try
                Loop
            Next I
            ' Reached only when the loop finishes. If an exception escapes, the Catch shows it and
            ' the connection is not closed here.
            mConexion.Close()
        Catch except As Exception
            MsgBox(except.ToString, MsgBoxStyle.Critical, "No se ha podido abrir la base de datos")
        End Try
    End Sub
#End Region

End Module
