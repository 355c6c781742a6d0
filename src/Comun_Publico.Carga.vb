Imports System.IO

' Module Comun_Publico: the loaders and checks of the login (FR_INICIO.Empresa_Ok calls them in
' this order: Carga_Cfg, Graba_Lee_Maw, Carga_Tareas, Carga_Conf_Braletro, Carga_Ram, Carga_Lis,
' Check_Ame, Carga_Teclado).
Partial Module Comun_Publico

    ''' <summary>The listings of the company (table CFGLIS: name, printer, copies, margins).</summary>
    Public DsCFGLIS As New DataSet
    ''' <summary>The company's custom developments ("a medida"), rows of AME of the configuration.</summary>
    Public DsAME As New DataSet

    ''' <summary>Checks the user and password of the login (Glo_Usu, Glo_Pass) against table USU of
    ''' the SQL Server company, takes the user's group, start screen and whether he is the
    ''' administrator (Glo_EsAdmin) and loads the configuration of the screens
    ''' (Carga_Config_Pantallas). A wrong user or password
    ''' gets the login's message and Existe_Emp False; so does a company whose database doesn't
    ''' answer. A USU without rows (a new company), or development mode, lets any user in. An
    ''' Access company has been checked already (FR_INICIO.Valida_Usuario_Access).</summary>
    Public Sub Carga_Cfg(ByVal Inicio As Boolean, ByRef Existe_Emp As Boolean)
        Glo_Hoy = ""
        If Not SqlServer Then Exit Sub
        Dim Usuario As DataTable
        Try
            Usuario = Consulta("SELECT * FROM USU WHERE CODUSU = @P0 AND PASUSU = @P1", Glo_Usu, Glo_Pass)
            If Usuario.Rows.Count = 0 And Not (Glo_Desarrollo Or Glo_DesarrolloBraletro) Then
                If Valor(Consulta("SELECT COUNT(*) FROM USU").Rows(0)(0)) <> 0 Then
                    MsgBox("Conexión errónea. Usuario o password incorrecto.")
                    Existe_Emp = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            MsgBox("*** AVISO: No se pudo abrir la empresa " & Glo_Catalogo & " en " & Glo_Dns & " ***" & vbCr & vbCr & ex.Message)
            Existe_Emp = False
            Exit Sub
        End Try
        Pantalla_Inicial = "PRINCIPAL"
        Glo_Gru = ""
        ' The administrator as the company's FN_ESADMIN tells it: user ADMIN, or one marked ADMUSU S.
        Glo_EsAdmin = UCase(Trim(Glo_Usu)) = "ADMIN"
        ' GRUUSU and FRMUSU come with the upgrade steps, so a database not yet upgraded lacks them.
        If Usuario.Rows.Count > 0 Then
            If Usuario.Columns.Contains("ADMUSU") AndAlso Cadena(Usuario.Rows(0)("ADMUSU")) = "S" Then Glo_EsAdmin = True
            If Usuario.Columns.Contains("FRMUSU") AndAlso Not Nada(Usuario.Rows(0)("FRMUSU")) Then Pantalla_Inicial = UCase(Cadena(Usuario.Rows(0)("FRMUSU")))
            If Usuario.Columns.Contains("GRUUSU") Then Glo_Gru = UCase(Cadena(Usuario.Rows(0)("GRUUSU")))
        End If
        Depura("Usuario correcto", False)
        ' The configuration (the table keys of CONFIG's FIC ...) is loaded before the upgrade steps,
        ' which save rows through New_row and Graba; what fails here loads with the first screen.
        Try
            Carga_Config_Pantallas()
        Catch ex As Exception
            Depura("Carga_Cfg: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>Loads the user's active scheduled tasks (CFGTAR) for the start screen's clock.</summary>
    Public Sub Carga_Tareas()
        DsTAR = New DataSet
        If SqlServer Then
            Try
                DsTAR.Tables.Add(Consulta("SELECT * FROM CFGTAR WHERE ACTCFGTAR = 'S' AND USUCFGTAR = @P0 ORDER BY NOMCFGTAR", Glo_Usu))
            Catch ex As Exception
                Depura("Carga_Tareas: " & ex.Message, False)
            End Try
        End If
        If DsTAR.Tables.Count = 0 Then DsTAR.Tables.Add(New DataTable("CFGTAR"))
        Existen_Tareas = DsTAR.Tables(0).Rows.Count > 0
        Existen_Tareas_PorSegundos = False
        For Each Fila As DataRow In DsTAR.Tables(0).Rows
            ' The cadence is minutes with the seconds as hundredths (0.30 is every 30 seconds).
            Dim Cadencia As Double = Valor(Fila("CADCFGTAR"))
            If Cadencia <> Math.Truncate(Cadencia) Then Existen_Tareas_PorSegundos = True
        Next
    End Sub

    ''' <summary>Loads the settings of the company folder's BRALETRO.TXT (lines such as
    ''' ALMACENALFA=1 or USATIPO1=S) into Accesos_Varios.</summary>
    Public Sub Carga_Conf_Braletro()
        Accesos_Varios = ""
        If Not File.Exists(Glo_Path & "BRALETRO.TXT") Then Exit Sub
        For Each Linea As String In File.ReadAllLines(Glo_Path & "BRALETRO.TXT")
            Linea = UCase(Trim(Linea))
            If Linea <> "" And Not Linea.StartsWith("-") Then Accesos_Varios &= Linea & ","
        Next
    End Sub

    ''' <summary>Loads the company's listings (CFGLIS) into DsCFGLIS.</summary>
    Public Sub Carga_Lis()
        DsCFGLIS = Datos.Sel("SELECT * FROM CFGLIS ORDER BY NOMCFGLIS", "", "", False)
        If DsCFGLIS.Tables.Count = 0 Then DsCFGLIS.Tables.Add(New DataTable("CFGLIS"))
    End Sub

    ''' <summary>Loads the company's custom developments, the rows of the configuration's AME whose
    ''' CODAME is the company; with Avisa they are listed.</summary>
    Public Sub Check_Ame(ByVal Avisa As Boolean)
        DsAME = New DataSet
        Try
            DsAME = Lee_Sql("SELECT * FROM AME WHERE CODAME = @P0", Conexion_Config_Sql(), Glo_Catalogo)
        Catch ex As Exception
            Depura("Check_Ame: " & ex.Message, False)
        End Try
        If DsAME.Tables.Count = 0 Then DsAME.Tables.Add(New DataTable("AME"))
        If Avisa And DsAME.Tables(0).Rows.Count > 0 Then
            MsgBox("Desarrollos a medida de " & Glo_Catalogo & ": " & DsAME.Tables(0).Rows.Count)
        End If
    End Sub

    ''' <summary>Builds the keyboard map Teclado: one column per key the screens look up (ESC, ENTER,
    ''' 0-9, A-Z, F1-F12, alone and with CTR+, ALT+, MAY+, ALTGR+ in the order the screens compose
    ''' them); the caption of a column holds the key's action (FUN-CARGATECLA fills them).</summary>
    Public Sub Carga_Teclado()
        Dim Teclas As New DataTable("TECLAS")
        Dim Base As New List(Of String) From {"ESC", "ENTER"}
        For C As Integer = Asc("0") To Asc("9") : Base.Add(Chr(C)) : Next
        For C As Integer = Asc("A") To Asc("Z") : Base.Add(Chr(C)) : Next
        For F As Integer = 1 To 12 : Base.Add("F" & F) : Next
        For Each Prefijo As String In {"", "CTR+", "ALT+", "ALT+CTR+", "MAY+", "MAY+CTR+", "MAY+ALT+", "MAY+ALT+CTR+", "ALTGR+"}
            For Each Tecla As String In Base
                Teclas.Columns.Add(Prefijo & Tecla).Caption = ""
            Next
        Next
        Teclado = Teclas
    End Sub

    ''' <summary>The automatic clock-in at login (Par FICHAUT=S): the user's entry is written to the
    ''' program's log CTS (kind FICHAJE).</summary>
    Public Sub Fichaje_Automatico()
        Controla_Braletro("ENTRADA " & Glo_Usu & " " & Environment.MachineName, "FICHAJE")
    End Sub

    ''' <summary>The workstation's switches (Depura_Fic, Depura_Men, Glo_Diseño), kept in the file
    ''' &lt;machine&gt;.MAW of the program folder as lines NAME=S/N: "L" reads them, "G" writes them.</summary>
    Public Sub Graba_Lee_Maw(ByVal Modo As String)
        Dim Fichero As String = WsofysPath & "\" & UCase(Environment.MachineName) & ".MAW"
        If UCase(Modo) = "G" Then
            File.WriteAllLines(Fichero, {"DEPURA_FIC=" & If(Depura_Fic, "S", "N"), "DEPURA_MEN=" & If(Depura_Men, "S", "N"), "DISEÑO=" & If(Glo_Diseño, "S", "N")})
        ElseIf File.Exists(Fichero) Then
            For Each Linea As String In File.ReadAllLines(Fichero)
                Dim Campos() As String = Split(UCase(Trim(Linea)), "=")
                If Campos.Length < 2 Then Continue For
                Dim Si As Boolean = Trim(Campos(1)) = "S"
                Select Case Trim(Campos(0))
                    Case "DEPURA_FIC" : Depura_Fic = Si
                    Case "DEPURA_MEN" : Depura_Men = Si
                    Case "DISEÑO" : Glo_Diseño = Si
                End Select
            Next
        End If
    End Sub

End Module
