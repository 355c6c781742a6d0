Option Strict Off
Option Explicit On

Partial Module Datos
    ''' <summary>
    ''' Jet OLE DB connection string for an Access file named MY.MDB, opened read/write with engine
    ''' type 5 and record-level locking mode 1.
    ''' </summary>
    Const Cnn_Std As String = "Provider=Microsoft.Jet.OLEDB.12.0;Password=""" & "" & """;User ID=Admin;Data Source=MY.MDB;Mode=ReadWrite;Extended Properties=""" & "" & """;Jet OLEDB:System database=""" & "" & """;Jet OLEDB:Registry Path=""" & "" & """;Jet OLEDB:Database Password=""" & "" & """;Jet OLEDB:Engine Type=5;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:New Database Password=""" & "" & """;Jet OLEDB:Create System Database=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:SFP=False"
    Private ConexionSQL As System.Data.SqlClient.SqlConnection
    Private ConexionSQLServidor As System.Data.SqlClient.SqlConnection
    Private Property Version() As String
    ''' <summary>
    ''' Glo_Usu is stored in upper case because Sel compares it against upper-case user names such
    ''' as "ADMIN" and "TES". Path must already end with a separator: "C:\App\" and "EMP1" give
    ''' "C:\App\EMP1\".
    ''' </summary>
    Public Sub Inicia(ByVal Lusuario As String, ByVal Path As String, ByVal EmpDir As String)
        Glo_Usu = UCase(Lusuario)
        Glo_Path = Path & EmpDir & "\"
    End Sub


    ''' <summary>
    ''' Chooses the back end for a connection string: Access strings go to Datos_Access, and other
    ''' strings are kept for Sel as the default SQL Server connection.
    ''' </summary>
    Public Sub Conecta(ByVal ConnStr As String)
        '/// NO VALE ABRIR SIEMPRE EL SQL MAS LISTO :_(, 
        If Config_Sql And InStr(UCase(ConnStr), "CONFIG") > 0 Then
            Usa_Conexion = False
            Exit Sub
        End If

        ' The ".MDB" test is case-sensitive. With SqlServer off, every string goes to Access,
        ' whatever it contains.
        If Not SqlServer Or InStr(ConnStr, ".MDB") > 0 Then               'hay tablas en Access
            Datos_Access.Conecta_Access(ConnStr)
        Else
            'Por ahora así
            ConexionSQL = New System.Data.SqlClient.SqlConnection(ConnStr)
            Glo_ConnStr = ConnStr
        End If
        ' Usa_Conexion is cleared on every path, including the early CONFIG exit.
        Usa_Conexion = False
    End Sub


    ''' <summary>
    ''' Runs a SELECT and returns a DataSet. It can answer from RAM tables, rewrite the query for
    ''' SQL Server, and retry on failure. Parametros, Ha_grabado, Datos_Ant and Modificados are used
    ''' only by the Access branch. On a failed SQL Server query the DataSet comes back with no
    ''' tables, so callers should check Tables.Count.
    ''' </summary>
    Public Function Sel(ByVal Query As String, Optional ByVal Parametros As String = "", Optional ByVal ConnStr As String = "", Optional ByVal Coge_Ram As Boolean = False, Optional ByRef Ha_grabado As Boolean = False, Optional ByRef Datos_Ant As Object = "", Optional ByVal Modificados As String = "", Optional No_Cambies_Comillas As Boolean = False) As DataSet

        Dim T2 As Long
        Dim CTIni As Long
        Dim Ds As New DataSet
        Dim sp As Short, Sp1 As Short
        Dim Tabla, Sql As String
        Dim AdaptadorSql As System.Data.SqlClient.SqlDataAdapter
        Dim ConnSql As System.Data.SqlClient.SqlConnection
        Dim Veces As Short
        Dim MensSql As String
        Dim Veces_Ora As Short
        ' Set once an error dialog has been shown, so a single call shows at most one message box
        ' and at most one retry prompt.
        Dim Bloqueado As Boolean = False

        ' The match needs the exact text "ALMARA = 1", spacing included. It turns the numeric
        ' comparison into a string literal.
        If InStr(Accesos_Varios, "ALMACENALFA=1") > 0 Then
            Query = Replace(Query, "ALMARA = 1", "ALMARA = '1'")
        End If
        '*** PARCHE AÑADIDO PARA CONECTAR CON EL SERVIDOR ACTUAL 06/06/2021
        If InStr(Query, "RUMBOSGA") > 0 Then
            ' Queries naming RUMBOSGA get a fixed SQL Server connection built by Genera_Cnn on the
            ' current Glo_Catalogo. An explicit (SQLSERVER|...) block, handled next, still
            ' overrides it.
            ConnStr = Genera_Cnn("SQLSERVER|203.0.113.10,1466|" & Glo_Catalogo & "|sa|<DB_PASSWORD>", "")
        End If
        ' An inline block such as "(SQLSERVER|a|b|c|d)" is cut out of the query, parentheses
        ' included, and turned into ConnStr. The block ends at the first ")" after it starts. If
        ' there is no ")", the query is left unchanged.
        sp = InStr(Query, "(SQLSERVER|")
        If sp > 0 Then
            Sp1 = InStr(sp, Query, ")")
            If Sp1 > 0 Then
                ConnStr = Mid(Query, sp, Sp1 - sp + 1)
                Query = Replace(Query, ConnStr, "")
                ConnStr = Genera_Cnn(Quita_Parentesis(ConnStr), "")
            End If
        End If
        If Coge_Ram Then
            Dim C As New DataSet
            Tabla = ""
            Sql = ""

            ' Only upper-case FROM is found. The table name is taken as 4 characters if the
            ' character at sp+8 is not a space, otherwise 3. "FROM ARA WHERE" gives "ARA", and
            ' "FROM ARTS WHERE" gives "ARTS".
            sp = InStr(Query, "FROM")
            If sp > 0 Then
                If Mid(Query, sp + 8, 1) <> " " Then
                    Tabla = Mid(Query, sp + 5, 4)
                Else
                    Tabla = Mid(Query, sp + 5, 3)
                End If
            End If
            ' Everything after WHERE, trimmed, becomes the filter for Get_Ram. "... WHERE CODARA =
            ' 1" gives "CODARA = 1".
            sp = InStr(Query, "WHERE")
            If sp > 0 Then
                Sql = Trim(Mid(Query, sp + 5, Len(Query) - sp - 4))
            End If

            ' Fics_Ram is matched as a substring, and a RAM table never reaches the database. An
            ' empty RAM result is replaced by a DataSet holding one empty DataTable, so callers
            ' can still read Tables(0).
            If Tabla <> "" And InStr(Fics_Ram, Tabla) > 0 Then
                C = Get_Ram(Tabla, Sql)
                If C.Tables(0).Rows.Count <> 0 Then
                    Sel = C
                    Exit Function
                Else
                    C = New DataSet
                    C.Tables.Add(New DataTable)
                    Sel = C
                    Exit Function
                End If
            End If
        End If

        AdaptadorSql = New System.Data.SqlClient.SqlDataAdapter
        ' VB's And binds tighter than Or, so this reads as (SqlServer and no .MDB and no .ACCDB)
        ' or ConnStr contains "Catalog=". A "Catalog=" string therefore always goes to SQL Server.
        If SqlServer And InStr(ConnStr, ".MDB") <= 0 And InStr(ConnStr, ".ACCDB") <= 0 Or InStr(ConnStr, "Catalog=") > 0 Then
            ' Double-quoted literals are turned into SQL Server single-quoted ones unless the
            ' caller asks otherwise.
            If Not No_Cambies_Comillas Then Query = Replace(Query, """", "'")
            ' Whenever CODPAR appears, the whole query is upper-cased, string values included,
            ' before 'AÑO' is changed to 'ANO'.
            If InStr(UCase(Query), "CODPAR") > 0 Then Query = Replace(UCase(Query), "CODPAR = 'AÑO'", "CODPAR = 'ANO'")
            '*** OCULTACION DE DATOS *****************************************************     XXXXXXXXXXXXX
            If Empresa("XXXXXXXXXXXXX") Then
                ' For users outside this list, the document-type filters are dropped and unbounded
                ' SELECTs get a TOP limit. Only queries starting exactly with "SELECT " are
                ' capped. Each later rule requires no " TOP " yet, so the first rule that fires
                ' decides the limit: "SELECT * FROM DAC" becomes "SELECT TOP 500 * FROM DAC".
                If Glo_Usu <> "ADMIN" And Glo_Usu <> "USUARIO1" And Glo_Usu <> "USUARIO2" And Glo_Usu <> "USUARIO3" Then
                    If InStr(UCase(Query), "(DOCCAC = 'ALB') AND") > 0 Then
                        ' Only these two casings are removed. The rest of the WHERE clause stays
                        ' as it is.
                        Query = Replace(Query, "(DOCCAC = 'ALB') and", "")
                        Query = Replace(Query, "(DOCCAC = 'ALB') AND", "")
                    End If
                    If (InStr(Query, "FROM ARA") > 0 Or (InStr(Query, "ARA INNER") > 0 And InStr(Query, " TOP ") = 0)) And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 5000 " & Mid(Query, 8, Len(Query))
                    End If
                    If InStr(Query, "FROM DAC") > 0 And InStr(Query, " TOP ") = 0 And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 500 " & Mid(Query, 8, Len(Query))
                    End If
                    If InStr(Query, "CAC INNER JOIN") > 0 And InStr(Query, " TOP ") = 0 And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 500 " & Mid(Query, 8, Len(Query))
                    End If
                    If InStr(Query, "ORDER BY FECCAC") > 0 And InStr(Query, " TOP ") = 0 And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 500 " & Mid(Query, 8, Len(Query))
                    End If
                    If InStr(UCase(Query), "(DOCCFC = 'FAC') AND") > 0 Then
                        Query = Replace(Query, "(DOCCFC = 'FAC') and", "")
                        Query = Replace(Query, "(DOCCFC = 'FAC') AND", "")
                    End If
                    If InStr(Query, "FROM DFC") > 0 And InStr(Query, " TOP ") = 0 And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 500 " & Mid(Query, 8, Len(Query))
                    End If
                    If InStr(Query, "CFC INNER JOIN") > 0 And InStr(Query, " TOP ") = 0 And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 500 " & Mid(Query, 8, Len(Query))
                    End If
                    If InStr(Query, "ORDER BY FECCFC") > 0 And InStr(Query, " TOP ") = 0 And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 500 " & Mid(Query, 8, Len(Query))
                    End If
                    If InStr(Query, "ARA INNER JOIN") > 0 And InStr(Query, " TOP ") = 0 And Mid(Query, 1, 7) = "SELECT " Then
                        Query = "SELECT TOP 5000 " & Mid(Query, 8, Len(Query))
                    End If
                End If
            End If
            '******************************************************************************
            '*** CORRECTO FORMA DE LIMITAR LOS REGISTROS ***********************************
            '******************************************************************************
            Query = Replace(Query, "TOP 100  DISTINCT", "DISTINCT TOP 100")
            ' T-SQL requires DISTINCT before TOP. Inserting TOP into "SELECT DISTINCT X" gives
            ' "SELECT TOP 500 DISTINCT X", which these lines turn into "SELECT DISTINCT TOP 500
            ' X".
            Query = Replace(Query, "TOP 500  DISTINCT", "DISTINCT TOP 500")
            Query = Replace(Query, "TOP 500 DISTINCT", "DISTINCT TOP 500")
            Query = Replace(Query, "TOP 5000  DISTINCT", "DISTINCT TOP 5000")
            Query = Replace(Query, "TOP 5000 DISTINCT", "DISTINCT TOP 5000")
            Query = Replace(Query, "TOP 100  DISTINCT", "DISTINCT TOP 100")
            Query = Replace(Query, "TOP 500  DISTINCT", "DISTINCT TOP 500")
            Query = Replace(Query, "TOP 500 DISTINCT", "DISTINCT TOP 500")
            Query = Replace(Query, "TOP 5000  DISTINCT", "DISTINCT TOP 5000")
            Query = Replace(Query, "TOP 5000 DISTINCT", "DISTINCT TOP 5000")

            ' Sustituye_Tablas runs after all the TOP and DISTINCT rewrites, so it sees their
            ' final text.
            If Haz_Susti_Tablas Then Query = Sustituye_Tablas(Query)

            If Empresa("FALLA") Then
                If Glo_Usu = "TES" Then
                    Dim ListoEmail As Boolean = False
                    ' The replacement only matches once the query has been upper-cased, which this
                    ' line also does. The column list then contains EMACLI in upper case, ready
                    ' for the blanking below.
                    Query = Replace(UCase(Query), "SELECT * FROM CLI", "SELECT CodCli,RzsCli,CifCli,NomCli,DirCli,PobCli,CpoCli,TelCli,TarCli,FpaCli,D1pCli,D2pCli,D3pCli,DcoCli,DppCli,DesCli,ReqCli,EnvCli,ViaCli,DelCli,RutCli,RapCli,BlqCli,MonCli,Ag2Cli,SecCli,DevCli,NfaCli,AgeCli,Te1Cli,TexCli,CadCli,Ea1Cli,Ea2Cli,PaiCli,EmaCli,WebCli,GfiCli,NmiCli,NdiCli,NmfCli,NdfCli,ComCli,BcoCli,DibCli,PbcCli,EntCli,SucCli,DigCli,CcbCli,TipCli,TdtCli,UffCli,RacCli,ImpCli,DixCli,IvaCli,Co1Cli,Co2Cli,Co3Cli,Co4Cli,PorCli,ObsCli,CueCli,RetCli,Ra1Cli,Ra2Cli,DeuCli,FacCli,IdiCli,PerCli,ClaCli,MaxCli,FeaCli,FebCli,EstCli,LisCli,Lt1Cli,Lt2Cli,Lt3Cli,Lt4Cli,Lt5Cli,Lc1Cli,Lc2Cli,Lc3Cli,Lc4Cli,Lc5Cli,PagCli,Ru1Cli,VisCli,CgoCli,SerCli,LT6CLI,LT7CLI,LT8CLI,LT9CLI,LT0CLI,LC6CLI,LC7CLI,LC8CLI,LC9CLI,LC0CLI,TTACLI,AVICLI,VALCLI,CYCCLI,RIACLI,DI1CLI,PO1CLI,PR1CLI,CP1CLI,PA1CLI,PRICLI,PABCLI,TAPCLI,AGDCLI,TR1CLI,TR2CLI,TR3CLI,RA3CLI,FP1CLI,AG3CLI,AG4CLI,AG5CLI,AG6CLI,ADECLI,BCECLI,PROCLI,CPECLI,TXRCLI,TXPCLI,TXACLI,TXFCLI,IM1FPACLI,CODFP1CLI,CLIFACCLI,IM2FPACLI,CODFP2CLI,DC1CLI,CPAICLI,TIPICLI,BICCLI,TICPCLI,USUALTCLI,USUMODCLI,BCENCLI,FCRCCLI,FCPCCLI,FCACCLI,FCFCCLI,DP1CLI,DE1CLI,NUBCOCLI,RET2CLI,REPCLI,RE1CLI,ENLCLI,EALBCLI,EFACCLI,WEBPASCLI,CVECLI,CYCCODCLI,CADPATCLI,EA3CLI,EA4CLI,CYCDIACLI,CYCANOCLI,CYCGRUCLI,CODPROCLI,CNAECLI,DPERCLI,DINICLI,NDI2CLI,NMI2CLI,NDF2CLI,NMF2CLI,MAXDIACLI,MAXDISCLI,CYCFSCLI,CYCFVCLI,CYCDECLI,IMPFACCLI,HORCLI,EDIALBCLI,DPTOCLI,CENTCLI,CARDOMCLI,EPEDCLI,CARCLI,TIPDEFCLI,FNACLI,SOCCLI,KMDCLI,ULTVISCLI,ULTFECCLI,IBACLI,WEBFRMCLI,ISNCLI,IMACLI,PEDPERCLI,SEPAB2BCLI,SEPACODCLI,SEPAORDCLI,SEPAFECCLI,ENVASNCLI,LOPDCLI,INCOTCLI,EFACTUCLI,PTCCLI,TIPIDECLI,FMODCLI,FAVCLNCLI,EFAC01CLI,EFAC02CLI,EFAC03CLI,EFAC04CLI,EFAC05CLI,EFAC06CLI,EFAC07CLI,WEBCODCLI,TR4CLI,RA4CLI,UBIPEDCLI,MARCADOCLI FROM CLI")  'Optimizamos las consultas por entrarle al Telefono - 16/12/2025
                    ' EMACLI is returned as an empty string. Only the text up to and including the
                    ' W of WHERE is rewritten, so conditions on EMACLI after WHERE still use the
                    ' real column. Without a WHERE, every occurrence is replaced.
                    sp = InStr(UCase(Query), "EMACLI")
                    If sp > 0 Then
                        Sp1 = InStr(UCase(Query), "WHERE")
                        If Sp1 > 0 Then
                            Query = Replace(UCase(Mid(Query, 1, Sp1)), "EMACLI", "'' AS EMACLI") & Mid(Query, Sp1 + 1, Len(Query))
                            ListoEmail = True
                        End If
                    End If
                    If Not ListoEmail Then
                        Query = Replace(UCase(Query), "EMACLI", "'' AS EMACLI")
                    End If
                End If
            End If

            ' A per-call ConnStr gets its own connection. Otherwise the shared ConexionSQL from
            ' Conecta is used, which is Nothing if Conecta never took the SQL branch.
            If ConnStr <> "" Then
                ConnSql = New System.Data.SqlClient.SqlConnection(ConnStr)
                AdaptadorSql.SelectCommand = New System.Data.SqlClient.SqlCommand(Query, ConnSql)
            Else
                AdaptadorSql.SelectCommand = New System.Data.SqlClient.SqlCommand(Query, ConexionSQL)
            End If

            ' 300 seconds, well above the default command timeout.
            AdaptadorSql.SelectCommand.CommandTimeout = 300

            Depura("AccesoDatos: " & Query, False)

            ' The outer loop repeats the whole query after an empty result, up to 5 extra times
            ' for some tasks or on the user's request. The inner loop retries Fill after
            ' recognised exceptions.
            Veces = 0
            Do
                If CTSTiempos Then
                    CTIni = DateTime.Now.Ticks \ TimeSpan.TicksPerMillisecond
                End If
                Veces_Ora = 0
                MensSql = ""
                ' Errors are recognised by message text, in both Spanish and English. Timeout and
                ' transport errors retry at once, up to 5 attempts in total. Network errors wait 5
                ' seconds first. Deadlocks wait 5 seconds and allow up to 15 attempts.
                Do
                    Try
                        AdaptadorSql.Fill(Ds)
                    Catch ex As Exception
                        MensSql = ex.ToString
                        Veces_Ora = Veces_Ora + 1
                        If InStr(ex.ToString, "tiempo de espera") > 0 And Veces_Ora < 5 Then
                            Continue Do  'Reintento
                        ElseIf InStr(ex.ToString, "en el nivel del transporte") > 0 And Veces_Ora < 5 Then
                            Continue Do  'Reintento
                        ElseIf InStr(ex.ToString, "relacionado con la red") > 0 And Veces_Ora < 5 Then
                            Retardo(5, False)  'La paramos 5 segungos y reintentamos 4 veces más
                            Continue Do  'Reintento
                        ElseIf InStr(ex.ToString, "interbloqueo") > 0 And Veces_Ora < 15 Then
                            Retardo(5, False)  'La paramos 5 segungos y reintentamos 14 veces más
                            Continue Do  'Reintento
                        ElseIf Avisa_Error Then
                            If InStr(ex.ToString, "Falta la comilla de cierre después de la cadena de caracteres") > 0 Or InStr(ex.ToString, "Unclosed quotation mark after the character string") > 0 Then
                                Depura("*** ERROR NO MOSTRADO ***" & ex.ToString, False)
                            ElseIf (InStr(UCase(ex.ToString), "ERROR EN EL NIVEL DEL TRANSPORTE") > 0 Or InStr(UCase(ex.ToString), "SE HA FORZADO LA INTERRUPCIÓN DE UNA CONEXIÓN") > 0) And Ejecutando_Tarea Then
                                Informe(ex.ToString, False, True)
                            ElseIf Not (Par("PORTA") = "S" Or Ejecutando_Tarea) And Not Bloqueado Then
                                MsgBox(ex.ToString & " en " & vbCr & Query, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
                                Bloqueado = True
                                If Glo_Desarrollo Then
                                    If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                                        _DepuraParada = ""
                                        ' Answering the debug prompt with Yes clears Bloqueado, so
                                        ' the retry prompt below can still appear.
                                        Bloqueado = False
                                    End If
                                End If
                            End If
                        Else
                            Depura("### Error function Sel ### " & Query, False)
                        End If
                    End Try
                    ' Reached after a successful Fill or an error that is not retried. A Continue
                    ' Do above skips it.
                    Exit Do
                Loop
                ' For background tasks of these companies, each empty result sends a notice email
                ' and reruns at once, up to 5 times.
                If Ds.Tables.Count = 0 And Ejecutando_Tarea And (Empresa("CELDA") Or Empresa("CCH") Or Empresa("PROFESA")) And Veces < 5 Then
                    Veces = Veces + 1
                    Enviar_Email("pruebas@empresa.example", "AVISO Reintento = " & Veces & " en " & Glo_Catalogo, "AVISO Reintento = " & Veces & " en " & Glo_Catalogo & "#NL##NL#" & Query, "soporte@empresa.example", "mail.empresa.example", "", "N", "Mensaje Jalmera", "", "")
                ElseIf Ds.Tables.Count = 0 Then
                    If Not Avisa_Error Then Depura("### Error function Sel ### " & Query, False)
                    If Avisa_Error And Not Ejecutando_Tarea And Not Bloqueado Then
                        Bloqueado = True
                        ' Yes loops back for another Fill. Because Bloqueado is now set, a second
                        ' failure in the same call exits without asking again.
                        If MsgBoxResult.Yes <> MsgBox(MensSql & vbCr & vbLf & vbCr & vbLf & "¿Desea reintentar?" & vbCr & vbLf & vbCr & vbLf & Query, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                            If Glo_Desarrollo Then
                                If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then _DepuraParada = ""
                            End If
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    ' Check_UltUsu runs only when the result has more than 5 rows.
                    If Ds.Tables(0).Rows.Count > 5 Then Check_UltUsu()
                    Exit Do
                End If
            Loop
            ' Control de Timepos - 06/08/2012
            If CTSTiempos Then
                ' CTSTiempos serves both as the on/off flag and as a threshold in milliseconds.
                ' CTIni is reset on every outer pass, so only the last attempt is timed. With
                ' CTSTiempos = 2000 and a 2500 ms query, "Segundos-2500" is logged.
                T2 = DateTime.Now.Ticks \ TimeSpan.TicksPerMillisecond
                If (T2 - CTIni) > CTSTiempos Then
                    Controla_Braletro("Segundos-" & (T2 - CTIni) & vbCrLf & Query, "TIEMPOS")
                End If
            End If

            AdaptadorSql.Dispose()
            ' Ds holds no tables if every attempt failed.
            Sel = Ds
        Else
            'La parte que corresponda a la Base de Datos Access
            Sel = Datos_Access.Access_Sel(Query, Parametros, ConnStr, Coge_Ram, Ha_grabado, Datos_Ant, Modificados)
        End If
    End Function

End Module
