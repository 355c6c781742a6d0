Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports Microsoft.Reporting.WinForms
Imports System.Data.Common
Imports System.Reflection
Imports CrystalDecisions.Windows.Forms
Imports Gma.QrCodeNet.Encoding
Imports System.Drawing.Imaging

Partial Module Datos


   ''' <summary>
   ''' Runs one statement that returns no rows, after rewriting its text for site options, quoting
   ''' conventions and placeholders. An empty ConnStr uses the shared ConexionSQL; otherwise each
   ''' attempt opens its own connection. Ok reports success and AvisaError controls the dialogs.
   ''' </summary>
   Sub Sql(Sentencia As String, Optional ConnStr As String = "", Optional ByRef Ok As Boolean = False, Optional ByRef AvisaError As Boolean = True)

      ' "-N" (upgrade steps that add columns which may already be there): the company's
      ' connection, and a failure is not reported.
      If ConnStr = "-N" Then ConnStr = "" : AvisaError = False

      ' The marker prefix is removed, and the statement is sent to the connection generated from
      ' the SERVIDORCN parameter.
      If InStr(Sentencia, "[GENERA_CNN_SERVIDORCN].") > 0 Then
         Sentencia = Replace(Sentencia, "[GENERA_CNN_SERVIDORCN].", "")
         ConnStr = Genera_Cnn(Par("SERVIDORCN"), "")
      End If

      If InStr(Sentencia, "RUMBOSGA") > 0 Then ConnStr = Genera_Cnn("SQLSERVER|203.0.113.10,1466|" + Glo_Catalogo + "|sa|<PASSWORD>", "")

      ' With ALMACENALFA=1, warehouse codes are text. Parameter declarations become VARCHAR(10)
      ' and the listed comparisons with 0 become comparisons with '0'. Only the exact spacing
      ' shown is matched.
      If InStr(Accesos_Varios, "ALMACENALFA=1") > 0 Then
         Sentencia = Replace(Sentencia, "@ALMACEN INTEGER", "@ALMACEN VARCHAR(10)")
         Sentencia = Replace(Sentencia, "@ALM INTEGER", "@ALM VARCHAR(10)")

         Sentencia = Replace(Sentencia, "ALMARA > 0", "ALMARA > '0'")
         Sentencia = Replace(Sentencia, "ALMDRC > 0", "ALMDRC > '0'")
         Sentencia = Replace(Sentencia, "ALMDPC > 0", "ALMDPC > '0'")
         Sentencia = Replace(Sentencia, "ALMDAC > 0", "ALMDAC > '0'")
         Sentencia = Replace(Sentencia, "ALMDFC > 0", "ALMDFC > '0'")
         Sentencia = Replace(Sentencia, "ALMDRP > 0", "ALMDRP > '0'")
         Sentencia = Replace(Sentencia, "ALMDPP > 0", "ALMDPP > '0'")
         Sentencia = Replace(Sentencia, "ALMDAP > 0", "ALMDAP > '0'")
         Sentencia = Replace(Sentencia, "ALMDFP > 0", "ALMDFP > '0'")
         Sentencia = Replace(Sentencia, "CODALM > 0", "CODALM > '0'")
         Sentencia = Replace(Sentencia, "ADEDMO > 0", "ADEDMO > '0'")
         Sentencia = Replace(Sentencia, "AORDMO > 0", "AORDMO > '0'")

      End If


      Dim Cmd As Data.SqlClient.SqlCommand = Nothing
      Dim Tiempo_Inicio As Date
      Ok = True

      ' Under read-only permission, statements that change data return at once with Ok still True,
      ' unless a version check is running or the text mentions ULTUSU. The test is on substrings
      ' anywhere in the text.
      If (InStr(UCase(Sentencia), "UPDATE") > 0 Or InStr(UCase(Sentencia), "DELETE") > 0 Or InStr(UCase(Sentencia), "INSERT") > 0) And Permiso_Solo_Consultas Then
         If Comprobando_Version = False And InStr(Sentencia, "ULTUSU") = 0 Then Exit Sub
      End If

      ' An empty statement does nothing and reports Ok.
      If Sentencia = "" Then Exit Sub

      ' The Access path is taken only when the connection string has no INITIAL CATALOG. A string
      ' with ".MDB" but a catalog goes on to SQL Server.
      If SqlServer = False Or InStr(ConnStr, ".MDB") > 0 Then
         If InStr(UCase(ConnStr), "INITIAL CATALOG") = 0 Then
            Access_Sql(Sentencia, ConnStr, Ok)
            Exit Sub
         End If
      End If

      If Haz_Susti_Tablas = True Then
         ' Table substitution is skipped for statements containing " CFGLIS " or "GRANT ".
         If InStr(Sentencia, " CFGLIS ") = 0 And InStr(Sentencia, "GRANT ") = 0 Then Sentencia = Sustituye_Tablas(Sentencia)
      End If
      ' With PORTA=S, ART references in the CELDA or PROFESA databases are redirected to CCH0,
      ' matched without regard to case.
      If Par("PORTA") = "S" Then
         If InStr(UCase(Sentencia), ".DBO.ART") > 0 Then
            Sentencia = Replace(Sentencia, ".CELDA.DBO.ART", ".CCH0.DBO.ART", 1, -1, CompareMethod.Text)
            Sentencia = Replace(Sentencia, ".PROFESA.DBO.ART", ".CCH0.DBO.ART", 1, -1, CompareMethod.Text)
         End If
      End If


      Dim N As Integer, M As Integer, P As Integer
      ' An UPDATE whose table list before SET has a comma is rewritten into the UPDATE ... SET ...
      ' FROM form. For example, "UPDATE ART A, FAM F SET A.X = F.Y WHERE A.FAM = F.COD" becomes
      ' "UPDATE ART A SET A.X = F.Y FROM  ART A, FAM F WHERE A.FAM = F.COD".
      If UCase(Mid(Sentencia, 1, 6)) = "UPDATE" And InStr(Sentencia, "OPENQUERY") = 0 Then
         If Not (Par("PORTA") = "S" And InStr(Sentencia, "UPDATE [") > 0) Then
            N = InStr(UCase(Sentencia), "SET ")

            If N > 0 Then
               M = InStr(Mid(Sentencia, 1, N), ",")
               If M > 0 Then
                  ' When the text before SET contains ',1433', ',1444' or ',1466', the comma is
                  ' not taken as a table list and the statement is left as it is.
                  If InStr(Mid(Sentencia, 1, N), ",1433") > 0 Or
                 InStr(Mid(Sentencia, 1, N), ",1444") > 0 Or
                 InStr(Mid(Sentencia, 1, N), ",1466") > 0 Then

                     '--------------------------
                     'no hace nada

                  Else
                     P = InStr(UCase(Sentencia), "WHERE")
                     ' With no WHERE, P points past the end. The SET part then runs to the end and
                     ' nothing is added after FROM.
                     If P = 0 Then P = Len(Sentencia) + 2
                     ' The rewrite is skipped when the statement names objects with ".dbo."
                     ' (case-sensitive).
                     If InStr(Sentencia, ".dbo.") <= 0 Then
                        Sentencia = Mid(Sentencia, 1, M - 1) + " " +
                               Mid(Sentencia, N, P - N - 1) + " FROM " +
                               Mid(Sentencia, 7, N - 7) +
                               Mid(Sentencia, P, Len(Sentencia))
                     End If
                  End If
               End If
            End If
         End If

      End If

      ' Statements without INSERT or UPDATE have every double quote turned into a single quote.
      ' The ElseIf handles INSERTs that use double-quoted values and no opening single-quoted
      ' value, and UPDATEs with = " assignments.
      If (InStr(Sentencia, Chr(34)) And InStr(Sentencia, "INSERT") = 0 And InStr(Sentencia, "UPDATE") = 0) Then
         Sentencia = Replace(Sentencia, Chr(34), "'")
      ElseIf InStr(Sentencia, "('") = 0 And InStr(Sentencia, "')") > 0 And (InStr(Sentencia, "(" + Chr(34)) > 0 Or
         InStr(Sentencia, Chr(34) + ")") > 0) And
         InStr(Sentencia, "INSERT ") > 0 Or
         InStr(Sentencia, " = " + Chr(34)) > 0 And InStr(Sentencia, "UPDATE") > 0 Then
         Sentencia = Replace(Sentencia, Chr(34), "'")
      End If

      ' For INSERT ... VALUES text that already contains single quotes, #s# becomes two single
      ' quotes, which is an escaped quote inside a literal; elsewhere it becomes one. #d# becomes
      ' a double quote. INSERTs into CFGPRE are left untouched.
      If InStr(Sentencia, "#") > 0 Then
         If InStr(Sentencia, "INTO CFGPRE") = 0 Then
            If InStr(Sentencia, "INSERT INTO") > 0 And
            InStr(Sentencia, "'") > 0 And
            InStr(Sentencia, "VALUES") > 0 Then
               Sentencia = Replace(Sentencia, "#s#", "''")
            Else
               Sentencia = Replace(Sentencia, "#s#", "'")
            End If
            Sentencia = Replace(Sentencia, "#d#", Chr(34))
         End If
      End If

      ' These placeholders are replaced after the quote conversion above, so the quotes they
      ' produce are not changed again.
      Sentencia = Replace(Sentencia, "_cs_", "''")
      Sentencia = Replace(Sentencia, "_pi_", "(")
      Sentencia = Replace(Sentencia, "_pd_", ")")

      Dim Segundos_Final As Integer, NumIntentos As Short

      If CTSTiempos <> 0 Then Tiempo_Inicio = Date.Now
      If ConnStr <> "" Then

' Repite_Cnn is the target when the user asks for a retry. It logs again and resets the attempt
' count.
Repite_Cnn:
         Depura("AccesoDatos: " + Sentencia, False)
         NumIntentos = 0
         Do While True
            ' A new connection is made on each pass and is disposed on both the success and the
            ' failure path.
            Dim MiConexionSql As Data.SqlClient.SqlConnection = Nothing
            Try '*** con parametro ConnStr -------------------------------
               MiConexionSql = New Data.SqlClient.SqlConnection(ConnStr)
               Cmd = New SqlCommand(Sentencia, MiConexionSql)

               ' BACKUP statements get a 30000-second timeout; all others have no limit.
               If InStr(Sentencia, "BACKUP") > 0 Then
                  Cmd.CommandTimeout = 30000
               Else
                  Cmd.CommandTimeout = 0
               End If

               Ok = True

               MiConexionSql.Open()
               Cmd.ExecuteNonQuery()
               MiConexionSql.Close()
               MiConexionSql.Dispose() : MiConexionSql = Nothing
            Catch ex As Exception
               If MiConexionSql IsNot Nothing Then MiConexionSql.Dispose() : MiConexionSql = Nothing
               Ok = False
               NumIntentos = NumIntentos + 1   ' Incrementa contador.

               Depura(Space(11) + "-----> " + ex.ToString, False)

               ' Timeout, transport and network messages get up to 5 attempts, and deadlocks get
               ' 15 with a Retardo wait. Ejecutando_Tarea is only checked once no retry applies,
               ' and it silences the dialogs.
               If InStr(ex.ToString, "tiempo de espera") > 0 And NumIntentos < 5 Then
                  Continue Do
               ElseIf InStr(ex.ToString, "en el nivel del transporte") > 0 And NumIntentos < 5 Then
                  Continue Do
               ElseIf InStr(ex.ToString, "relacionado con la red") > 0 And NumIntentos < 5 Then
                  Continue Do
               ElseIf InStr(ex.ToString, "interbloqueo") > 0 And NumIntentos < 15 Then
                  Retardo(5, False)
                  Continue Do
               ElseIf Ejecutando_Tarea Then
                  AvisaError = False
               End If

               If AvisaError Then

                  If InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or InStr(ex.ToString, "FOREIGN KEY") Then
                     Mensaje_Jalmera_Sql(ex.ToString, Sentencia)
                  ElseIf InStr(ex.ToString, "NO_ERROR") = 0 And InStr(ex.ToString, "UPDATE LICEN") = 0 Then

                     ' When the statement contains SQLOLEDB, only its first 30 characters are
                     ' shown.
                     If InStr(Sentencia, "SQLOLEDB") > 0 Then
                        MsgBox(Datos_Catalogo_Usuario() + " AVISO: La instrucción " + Chr(13) +
                      Mid(Sentencia, 1, 30) + Chr(13) +
                      "no se realizó correctamente en " &
                      NumIntentos & " intentos " + Chr(13) +
                      ex.ToString)
                     Else
                        MsgBox(Datos_Catalogo_Usuario() + " AVISO: La instrucción " + Chr(13) +
                        Mid(Sentencia, 1, 7000) + Chr(13) +
                        "no se realizó correctamente en " &
                        NumIntentos & " intentos " + Chr(13) +
                        ex.ToString)
                     End If

                     If vbYes = MsgBox(Datos_Catalogo_Usuario() + " ¿Desea reintentar?", vbYesNo + vbDefaultButton2) Then GoTo Repite_Cnn

                     If Glo_Desarrollo Then
                        If vbYes = MsgBox("¿*** PARADA PARA DEPURAR ***?", vbYesNo + vbDefaultButton2) Then _DepuraParada = ""
                     End If
                  End If
               End If
            End Try
            Exit Do
         Loop

         ' The shared-connection block is skipped, so timing and disposal at Fin_sub run for both
         ' paths.
         GoTo Fin_sub
      End If

Repite: ' *** Sin ConnStr coge la conexión por defecto ConexionSQL -------------------------------
      ' A single command on the shared connection is reused for every retry.
      Cmd = New SqlCommand(Sentencia, ConexionSQL)

      If InStr(Sentencia, "BACKUP") > 0 Then
         Cmd.CommandTimeout = 30000
      Else
         Cmd.CommandTimeout = 0
      End If

      Depura("AccesoDatos: " + Sentencia, False)

      Err.Clear()

      ' With Siempre_Abierta on, the connection is assumed to be open already and is not touched.
      If Siempre_Abierta = False Then
         If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
      End If

      NumIntentos = 0
      Do While True
         Try
            Ok = True
            Cmd.ExecuteNonQuery()
         Catch ex As Exception
            Ok = False
            NumIntentos = NumIntentos + 1   ' Incrementa contador.

            Depura(Space(11) + "-----> " + ex.ToString, False)

            If InStr(ex.ToString, "tiempo de espera") > 0 And NumIntentos < 5 Then
               Continue Do
            ElseIf InStr(ex.ToString, "en el nivel del transporte") > 0 And NumIntentos < 5 Then
               Continue Do
            ElseIf InStr(ex.ToString, "relacionado con la red") > 0 And NumIntentos < 5 Then
               Continue Do
            ElseIf InStr(ex.ToString, "interbloqueo") > 0 And NumIntentos < 15 Then
               Retardo(5, False)
               Continue Do
            ElseIf Ejecutando_Tarea Then
               AvisaError = False
            End If

            If AvisaError Then
               If InStr(ex.ToString, "Jalmera:") > 0 Or InStr(ex.ToString, "COLUMN REFERENCE") > 0 Or
            InStr(ex.ToString, "_RESTRICCIONES") > 0 Or InStr(ex.ToString, "COLUMN CHECK") > 0 Or InStr(ex.ToString, "FOREIGN KEY") > 0 Then
                  Mensaje_Jalmera_Sql(ex.ToString, Sentencia)
                  ' #NL# markers in the error text are turned into line breaks before the user is
                  ' offered a retry.
                  If vbYes = MsgBox(Datos_Catalogo_Usuario() + vbNewLine + vbNewLine + Replace(ex.ToString, "#NL#", vbNewLine) + vbNewLine + vbNewLine + "¿Desea reintentar?", vbYesNo + vbDefaultButton2) Then GoTo Repite
                  If Glo_Desarrollo Then
                     If vbYes = MsgBox("¿*** PARADA PARA DEPURAR ***?", vbYesNo + vbDefaultButton2) Then _DepuraParada = ""
                  End If
               ElseIf InStr(ex.ToString, "NO_ERROR") = 0 Then

                  If InStr(Sentencia, "SQLOLEDB") > 0 Then
                     MsgBox(Datos_Catalogo_Usuario() + " AVISO: La instrucción " + Chr(13) +
                     Mid(Sentencia, 1, 30) + Chr(13) +
                     "no se realizó correctamente en " &
                     NumIntentos & " intentos " + Chr(13) +
                     ex.ToString)
                  Else
                     ' This linked-server error about committing the transaction counts as
                     ' success, so the loop ends with no message.
                     If InStr(ex.ToString, "servidor vinculado") > 0 And InStr(ex.ToString, "confirma la transacción") > 0 Then
                        Ok = True
                        Exit Do
                     Else
                        MsgBox(Datos_Catalogo_Usuario() + " AVISO: La instrucción " + Chr(13) +
                        Mid(Sentencia, 1, 7000) + Chr(13) +
                        "no se realizó correctamente en " &
                        NumIntentos & " intentos " + Chr(13) +
                        ex.ToString)
                     End If

                  End If

                  If vbYes = MsgBox(Datos_Catalogo_Usuario() + " ¿Desea reintentar?", vbYesNo + vbDefaultButton2) Then GoTo Repite
                  If Glo_Desarrollo Then
                     If vbYes = MsgBox("¿*** PARADA PARA DEPURAR ***?", vbYesNo + vbDefaultButton2) Then _DepuraParada = ""
                  End If
               End If
            Else
               '*************************************************************
               '*** Estos mensajes vienen provocados por braletro por algún bug
               '*** Sería quitar validación "MSDASQL" cuando se eliminen tablas Braletro3
               '*** linked server
               '************************************************************************
               If InStr(ex.ToString, "informó de un error que confirma la transacción actual") > 0 And InStr(ex.ToString, "MSDASQL") > 0 Then
                  Ok = True
               End If
               '*** linked server
               If InStr(ex.ToString, "El conjunto de filas utiliza simultaneidad optimista") > 0 And InStr(ex.ToString, "MSDASQL") > 0 Then
                  Ok = True
               End If
               '*** linked server
               If InStr(ex.ToString, "linked server") > 0 And InStr(ex.ToString, "algunos valores han cambiado desde la última vez que se leyó") > 0 Then
                  Ok = True
               End If
            End If
         End Try
         ' Reached after success or after the last failed attempt. Continue Do is the only way
         ' back into the loop.
         Exit Do
      Loop

      If Siempre_Abierta = False Then
         ConexionSQL.Close()
      End If

Fin_sub:
      If CTSTiempos <> 0 Then
         ' The value holds elapsed milliseconds, compared with CTSTiempos.
         Segundos_Final = CInt((Date.Now - Tiempo_Inicio).TotalMilliseconds)
         If Segundos_Final > CTSTiempos Then
            Controla_Braletro("Segundos-" + CStr(Segundos_Final) + Chr(13) + Chr(10) + Sentencia, "TIEMPOS")
         End If
      End If

      ' Cmd was created on both SQL Server paths before this point.
      Cmd.Dispose()
   End Sub

   ''' <summary>
   ''' Returns a new, detached row with the schema of Fic held in Ds_Fic, loading it through
   ''' Carga_Row_Vacia the first time. The row is not added to the table. If loading fails to create
   ''' the table, Nothing is returned.
   ''' </summary>
   Function New_row(Fic As String) As Data.DataRow

      If Ds_Fic.Tables.IndexOf(Fic) = -1 Then Carga_Row_Vacia(Fic)

      If Ds_Fic.Tables.IndexOf(Fic) <> -1 Then
         Return Ds_Fic.Tables(Fic).NewRow
      Else
         Return Nothing
      End If

   End Function


End Module
